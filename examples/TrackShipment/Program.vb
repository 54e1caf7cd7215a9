''' <summary>
''' Tracks shipments with DHLTrackingService, as a calling program would.
''' Arguments: [--test] unlock-key user-id password tracking-number [tracking-number ...]
''' </summary>
Module Program
    ''' <summary>
    ''' Only a first argument of exactly "--test" switches modes, and it is dropped so the other
    ''' arguments sit in the same positions either way: "--test K U P 123" leaves K U P 123.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        Dim testOnly As Boolean = args.Length > 0 AndAlso args(0) = "--test"
        If testOnly Then args = args.Skip(1).ToArray()
        ' Needs a key, a user ID, a password and at least one tracking number; exit code 1 marks a
        ' usage error, and a failed transaction returns 2.
        If args.Length < 4 Then
            Console.WriteLine("Usage: TrackShipment [--test] unlock-key user-id password tracking-number [tracking-number ...]")
            Return 1
        End If

        Dim service As New DHLTrackingService()
        Console.WriteLine("Version: " & service.Version)
        ' The Boolean result of the unlock is not checked here; the next line reports the outcome
        ' through IsUnlocked.
        service.UnlockComponent(args(0))
        Console.WriteLine("IsUnlocked: " & service.IsUnlocked)
        service.DHLUserID = args(1)
        service.DHLPassword = args(2)

        ' Every argument after the password is a tracking number and is passed as given; any
        ' cleaning happens inside the service.
        Dim numbers() As String = args.Skip(3).ToArray()
        Dim response As TrackingResponse
        If testOnly Then
            response = service.TestTrackRequest(numbers)
        Else
            response = service.TrackRequest(numbers)
        End If

        Console.WriteLine("TransactionSuccessful: " & response.TransactionSuccessful)
        Console.WriteLine("TransactionErrorMessage: " & response.TransactionErrorMessage)
        Console.WriteLine("TransactionErrorCode: " & response.TransactionErrorCode)
        For Each item As Shipment In response.Shipments
            ' A processed shipment prints its result description, and a failed one prints its own
            ' error message.
            If item.ShipmentProcessedSuccessfully Then
                Console.WriteLine(item.TrackingNumber & " processed: True " & item.ResultDescription)
            Else
                Console.WriteLine(item.TrackingNumber & " processed: False " & item.ShipmentErrorMessage)
            End If
            For Each activity As ActivityDetail In item.ActivityDetails
                Console.WriteLine("  " & activity.ActivityDate & " " & activity.ActivityTime & " " & activity.ActivityDescription & " " & activity.ActivityCity)
            Next
        Next
        ' Only the transaction-level flag sets the exit code, so a run where single shipments were
        ' not found can still return 0.
        Return If(response.TransactionSuccessful, 0, 2)
    End Function
End Module
