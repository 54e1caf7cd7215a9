' Holds the state of one web request: the body built by the caller, the XML reply loaded by the
' ServiceUtilities send routines, and an error flag with code and message. Those routines skip a
' transaction whose IsError is already set and, on failure, set it and replace the response.
Imports System.Text
Imports System.Xml

Friend Class ServiceTransaction
    Private m_sbTransactionSB As New StringBuilder
    Private m_bIsError As Boolean = False
    ''' <summary>
    ''' Starts as an empty document so the send routines can LoadXml straight into it.
    ''' </summary>
    Private m_xmlDocResponse As New XmlDocument
    Private m_strTransactionErrorMessage As String = ""
    Private m_strTransactionErrorCode As String = ""

    Friend Property TransactionErrorCode() As String
        Get
            Return m_strTransactionErrorCode
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then m_strTransactionErrorCode = Value.Trim
        End Set
    End Property
    Friend Property TransactionErrorMessage() As String
        Get
            Return m_strTransactionErrorMessage
        End Get
        Set(ByVal Value As String)
            ' Messages are stored trimmed and upper-cased: " timeout " becomes "TIMEOUT".
            If Not IsNothing(Value) Then m_strTransactionErrorMessage = Value.Trim.ToUpper
        End Set
    End Property

    Friend Property XMLResponse() As XmlDocument
        Get
            Return m_xmlDocResponse
        End Get
        Set(ByVal Value As XmlDocument)
            If Not IsNothing(Value) Then m_xmlDocResponse = Value
        End Set
    End Property

    Friend Property IsError() As Boolean
        Get
            Return m_bIsError
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then m_bIsError = Value
        End Set
    End Property
    Friend Property RequestBody() As StringBuilder
        Get
            Return m_sbTransactionSB
        End Get
        Set(ByVal Value As StringBuilder)
            m_sbTransactionSB = Value
        End Set
    End Property

End Class
