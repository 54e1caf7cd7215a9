''' <summary>
''' Holds the service login that DhlTrackingClient writes into each request and checks before
''' sending.
''' </summary>
Friend Class DhlCredentials
    Private mstrDHLUserID As String = ""
    Private mstrDHLPassword As String = ""

    ''' <summary>
    ''' Passes both stored fields through StripXmlDelimiters first, so the emptiness test sees the
    ''' result of that call. It then reports the first empty value, user ID before password, through
    ''' strErrMsg, and leaves strErrMsg untouched on success.
    ''' </summary>
    Friend Function ValidateCredentials(ByRef strErrMsg As String) As Boolean
        ServiceUtilities.StripXmlDelimiters(mstrDHLUserID)
        ServiceUtilities.StripXmlDelimiters(mstrDHLPassword)

        If mstrDHLUserID = "" Then
            strErrMsg = "INVALID DHL USER ID IN LICENSE OBJECT"
        ElseIf mstrDHLPassword = "" Then
            strErrMsg = "INVALID DHL PASSWORD IN LICENSE OBJECT"
        Else
            Return True
        End If

        Return False
    End Function

    Public Sub New()
    End Sub

    Public Property DHLPassword() As String
        Get
            Return mstrDHLPassword
        End Get
        Set(ByVal value As String)
            ' Nothing is ignored and the previous value is kept. Other values are trimmed, so
            ' all-space input becomes empty and later fails validation.
            If IsNothing(value) Then Exit Property
            mstrDHLPassword = value.Trim()
        End Set
    End Property

    Public Property DHLUserID() As String
        Get
            Return mstrDHLUserID
        End Get
        Set(ByVal value As String)
            If IsNothing(value) Then Exit Property
            mstrDHLUserID = value.Trim()
        End Set
    End Property
End Class
