' Serializable bundle of the settings for mailing a report: addresses, subject and body,
' attachment format and file name, SMTP server, port, login and SSL switch, a PDF password, a
' read-receipt flag and a switch for skipping reports with no records.
Namespace Common
<Serializable()> _
Public Class emailOptionList
    Public Recipients As String
    Public Subject As String
    Public CC As String
    Public BCC As String
    Public Body As String
    Public AttachmentFormat As String
    Public SMTPServer As String
    Public FromAddress As String
    ''' <summary>
    ''' A plain Integer with no range check, so 0 or a number above 65535 is stored as given.
    ''' </summary>
    Public SMTPPort As Integer
    Public SMTPAuthentication As Boolean
    Public SMTPUser As String
    Public SMTPPassword As String
    Public AttachmentFileName As String
    Public requestreadreceipt As Boolean
    Public pdfPassword As String
    Public EmailSupressIfNoRecords As Boolean
    Public UseSSL As Boolean

    ''' <summary>
    ''' The seventeen arguments are taken by position, and many neighbours are Strings, so two
    ''' swapped arguments still compile and fill the wrong fields.
    ''' </summary>
    Public Sub New(ByVal Recipients As String, ByVal Subject As String, ByVal CC As String, ByVal BCC As String, ByVal Body As String, _
                   ByVal AttachmentFormat As String, ByVal SMTPServer As String, ByVal FromAddress As String, ByVal SMTPPort As Integer, _
                   ByVal SMTPAuthentication As Boolean, ByVal SMTPUser As String, ByVal SMTPPassword As String, ByVal AttachmentFileName As String, _
                   ByVal requestreadreceipt As Boolean, ByVal pdfPassword As String, ByVal EmailSupressIfNoRecords As Boolean, ByVal UseSSL As Boolean)
        Me.Recipients = Recipients
        Me.Subject = Subject
        Me.CC = CC
        Me.BCC = BCC
        Me.Body = Body
        Me.AttachmentFormat = AttachmentFormat
        Me.SMTPServer = SMTPServer
        Me.FromAddress = FromAddress
        Me.SMTPPort = SMTPPort
        Me.SMTPAuthentication = SMTPAuthentication
        Me.SMTPUser = SMTPUser
        Me.SMTPPassword = SMTPPassword
        Me.AttachmentFileName = AttachmentFileName
        Me.requestreadreceipt = requestreadreceipt
        Me.pdfPassword = pdfPassword
        Me.EmailSupressIfNoRecords = EmailSupressIfNoRecords
        Me.UseSSL = UseSSL
    End Sub
End Class
End Namespace
