' Serializable save settings: export format as text, destination folder, file name, a PDF password
' and a switch for skipping reports with no records; the constructor copies all five unchecked.
Namespace Common
<Serializable()> _
Public Class saveOptionList
    Public FileFormat As String
    Public DestinationDirectory As String
    Public FileName As String
    Public pdfPassword As String
    Public SaveSupressIfNoRecords As Boolean

    Public Sub New(ByVal FileFormat As String, ByVal DestinationDirectory As String, ByVal FileName As String, ByVal pdfPassword As String, ByVal SaveSupressIfNoRecords As Boolean)
        Me.FileFormat = FileFormat
        Me.DestinationDirectory = DestinationDirectory
        Me.FileName = FileName
        Me.pdfPassword = pdfPassword
        Me.SaveSupressIfNoRecords = SaveSupressIfNoRecords
    End Sub
End Class
End Namespace
