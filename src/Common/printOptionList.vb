' Serializable print settings: printer name, orientation kept as text rather than an enum, and a
' no-records suppression flag, all copied unchecked.
Namespace Common
<Serializable()> _
Public Class printOptionList
    Public PrinterName As String
    Public PrintOrientation As String
    Public PrintSupressIfNoRecords As Boolean

    Public Sub New(ByVal PrinterName As String, ByVal PrintOrientation As String, ByVal PrintSupressIfNoRecords As Boolean)
        Me.PrinterName = PrinterName
        Me.PrintOrientation = PrintOrientation
        Me.PrintSupressIfNoRecords = PrintSupressIfNoRecords
    End Sub
End Class
End Namespace
