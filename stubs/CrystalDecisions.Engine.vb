' Plain stand-in for the report engine's CrystalDecisions.CrystalReports.Engine namespace (the
' engine itself is not rebuilt). A report file here is plain text of this stand-in's own, one item
' a line, fields split by "|":
'   table|Name|Server|Database|User|Password
'   parameter|Name|ValueKind          (a ParameterValueKind name, e.g. StringParameter)
'   row|Field1|Field2|...
' Export writes the tables' logins, the applied parameter values and the rows in the chosen
' format; PrintToPrinter writes a print record to the folder named by SELRORO_PRINT_DIR (the temp
' folder by default), since a printer is a device.
Namespace CrystalDecisions.CrystalReports.Engine
    Public Class Table
        Public Name As String
        Public LogOnInfo As New TableLogOnInfo

        Public Sub ApplyLogOnInfo(ByVal logOnInfo As TableLogOnInfo)
            Me.LogOnInfo = logOnInfo
        End Sub
    End Class

    Public Class Tables
        Inherits List(Of Table)
    End Class

    Public Class Database
        Public Tables As New Tables
    End Class

    Public Class ParameterFieldDefinition
        Public Name As String
        Public ParameterValueKind As ParameterValueKind
        Private mValues As New ParameterValues

        Public ReadOnly Property CurrentValues As ParameterValues
            Get
                Dim copy As New ParameterValues
                copy.AddRange(mValues)
                Return copy
            End Get
        End Property

        Public Sub ApplyCurrentValues(ByVal values As ParameterValues)
            mValues = New ParameterValues
            mValues.AddRange(values)
        End Sub
    End Class

    Public Class ParameterFieldDefinitions
        Inherits Dictionary(Of String, ParameterFieldDefinition)
    End Class

    Public Class DataDefinition
        Public ParameterFields As New ParameterFieldDefinitions
    End Class

    Public Class ReportOptions
        Public EnableSaveDataWithReport As Boolean = True
    End Class

    Public Class PrintOptions
        Public PrinterName As String = ""
        Public PaperOrientation As PaperOrientation
    End Class

    Public Class ReportDocument
        Implements IDisposable

        Public Database As New Database
        Public DataSourceConnections As New List(Of ConnectionInfo)
        Public Subreports As New List(Of ReportDocument)
        Public DataDefinition As New DataDefinition
        Public ReportOptions As New ReportOptions
        Public ExportOptions As New ExportOptions
        Public PrintOptions As New PrintOptions
        Public Rows As New List(Of String())
        Private mFileName As String

        ''' <summary>
        ''' openMethod is ignored here, while the real engine uses it to choose between opening the
        ''' file itself and opening a temporary copy.
        ''' </summary>
        Public Sub Load(ByVal fileName As String, ByVal openMethod As OpenReportMethod)
            For Each line As String In File.ReadAllLines(fileName)
                Dim fields As String() = line.Split("|"c)
                Select Case fields(0)
                    Case "table"
                        Dim table As New Table With {.Name = fields(1)}
                        table.LogOnInfo.ConnectionInfo = New ConnectionInfo With {.ServerName = fields(2), .DatabaseName = fields(3), .UserID = fields(4), .Password = fields(5)}
                        Database.Tables.Add(table)
                        DataSourceConnections.Add(New ConnectionInfo With {.ServerName = fields(2), .DatabaseName = fields(3), .UserID = fields(4), .Password = fields(5)})
                    Case "parameter"
                        DataDefinition.ParameterFields.Add(fields(1), New ParameterFieldDefinition With {.Name = fields(1), .ParameterValueKind = [Enum].Parse(GetType(ParameterValueKind), fields(2))})
                    Case "row"
                        Rows.Add(fields.Skip(1).ToArray())
                End Select
            Next
            mFileName = fileName
        End Sub

        ' The report's content as lines of cells: one per table, one per parameter, one per row.
        Private Function Content() As List(Of String())
            If mFileName Is Nothing Then Throw New InvalidOperationException("The report is not loaded.")
            Dim lines As New List(Of String())
            For Each table As Table In Database.Tables
                With table.LogOnInfo.ConnectionInfo
                    lines.Add(New String() {"table", table.Name, .ServerName, .DatabaseName, .UserID})
                End With
            Next
            For Each field As ParameterFieldDefinition In DataDefinition.ParameterFields.Values
                Dim cells As New List(Of String) From {"parameter", field.Name}
                For Each value As ParameterValue In field.CurrentValues
                    cells.Add(value.ToString())
                Next
                lines.Add(cells.ToArray())
            Next
            lines.AddRange(Rows)
            Return lines
        End Function

        ''' <summary>
        ''' ExportDestinationType is never read here, and the output always goes to DiskFileName;
        ''' the real engine sends the report to whatever destination that type selects.
        ''' </summary>
        Public Sub Export()
            Dim lines As List(Of String()) = Content()
            Dim fileName As String = ExportOptions.ExportDestinationOptions.DiskFileName
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileName.Replace("\"c, Path.DirectorySeparatorChar))))
            Select Case ExportOptions.ExportFormatType
                Case ExportFormatType.PortableDocFormat
                    Using stream As New FileStream(fileName, FileMode.Create)
                        Dim document As New iTextSharp.text.Document
                        iTextSharp.text.pdf.PdfWriter.GetInstance(document, stream)
                        document.Open()
                        For Each cells As String() In lines
                            document.Add(New iTextSharp.text.Paragraph(String.Join(" ", cells)))
                        Next
                        document.Close()
                    End Using
                Case ExportFormatType.HTML32, ExportFormatType.HTML40
                    Dim html As New System.Text.StringBuilder("<html><body><table>")
                    For Each cells As String() In lines
                        html.Append("<tr><td>" & String.Join("</td><td>", cells.Select(Function(c) System.Net.WebUtility.HtmlEncode(c))) & "</td></tr>")
                    Next
                    File.WriteAllText(fileName, html.Append("</table></body></html>").ToString())
                Case ExportFormatType.CharacterSeparatedValues
                    Dim separator As String = ExportOptions.ExportFormatOptions.SeparatorText
                    File.WriteAllLines(fileName, lines.Select(Function(cells) String.Join(separator, cells)))
                ' Every format other than PDF, HTML and CSV comes out here as tab-separated lines
                ' of cells, unlike the real engine, which writes each format in its own layout.
                Case Else
                    File.WriteAllLines(fileName, lines.Select(Function(cells) String.Join(vbTab, cells)))
            End Select
        End Sub

        ''' <summary>
        ''' collated and the page range are ignored here, while the real engine honours them when
        ''' printing.
        ''' </summary>
        Public Sub PrintToPrinter(ByVal nCopies As Integer, ByVal collated As Boolean, ByVal startPageN As Integer, ByVal endPageN As Integer)
            Dim lines As List(Of String()) = Content()
            Dim folder As String = Environment.GetEnvironmentVariable("SELRORO_PRINT_DIR")
            If String.IsNullOrEmpty(folder) Then folder = Path.GetTempPath()
            Directory.CreateDirectory(folder)
            Dim record As New List(Of String) From {"printer" & vbTab & PrintOptions.PrinterName, "orientation" & vbTab & PrintOptions.PaperOrientation.ToString(), "copies" & vbTab & nCopies}
            record.AddRange(lines.Select(Function(cells) String.Join(vbTab, cells)))
            File.WriteAllLines(Path.Combine(folder, "print-" & Guid.NewGuid().ToString() & ".txt"), record)
        End Sub

        Public Sub Close()
            mFileName = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class
End Namespace
