' Plain stand-in for the report engine's CrystalDecisions.Shared namespace (the engine itself is
' not rebuilt). Only the types and members that Common/crystalReportsFunctions.vb uses; the option
' classes just keep the values they are given.
Namespace CrystalDecisions.Shared
    Public Enum OpenReportMethod
        OpenReportByDefault
        OpenReportByTempCopy
    End Enum

    Public Enum ParameterValueKind
        NumberParameter
        CurrencyParameter
        BooleanParameter
        DateParameter
        StringParameter
        DateTimeParameter
        TimeParameter
    End Enum

    Public Enum RangeBoundType
        NoBound
        BoundExclusive
        BoundInclusive
    End Enum

    Public Enum PaperOrientation
        DefaultPaperOrientation
        Portrait
        Landscape
    End Enum

    Public Enum ExportDestinationType
        NoDestination
        DiskFile
    End Enum

    ''' <summary>
    ''' This enum lacks members of the real ExportFormatType, EditableRTF among them.
    ''' </summary>
    Public Enum ExportFormatType
        NoFormat
        CrystalReport
        RichText
        WordForWindows
        Excel
        PortableDocFormat
        HTML32
        HTML40
        ExcelRecord
        Text
        CharacterSeparatedValues
        TabSeperatedText
        Xml
        ExcelWorkbook
    End Enum

    Public Class ConnectionInfo
        Public ServerName As String = ""
        Public DatabaseName As String = ""
        Public UserID As String = ""
        Public Password As String = ""

        Public Sub SetConnection(ByVal server As String, ByVal database As String, ByVal user As String, ByVal password As String)
            ServerName = server
            DatabaseName = database
            UserID = user
            Me.Password = password
        End Sub
    End Class

    Public Class TableLogOnInfo
        Public ConnectionInfo As New ConnectionInfo
    End Class

    Public Class ParameterValue
    End Class

    Public Class ParameterDiscreteValue
        Inherits ParameterValue
        Public Value As Object

        Public Overrides Function ToString() As String
            Return CStr(Value)
        End Function
    End Class

    ''' <summary>
    ''' The real range value also has LowerBoundType; this one keeps only UpperBoundType, so a lower
    ''' bound can't be made exclusive here.
    ''' </summary>
    Public Class ParameterRangeValue
        Inherits ParameterValue
        Public StartValue As Object
        Public EndValue As Object
        Public UpperBoundType As RangeBoundType = RangeBoundType.BoundInclusive

        Public Overrides Function ToString() As String
            If UpperBoundType = RangeBoundType.NoBound Then Return CStr(StartValue) & ".."
            Return CStr(StartValue) & ".." & CStr(EndValue)
        End Function
    End Class

    Public Class ParameterValues
        Inherits List(Of ParameterValue)
    End Class

    Public Class DiskFileDestinationOptions
        Public DiskFileName As String
    End Class

    Public Class ExportOptions
        Public ExportDestinationOptions As Object
        Public ExportDestinationType As ExportDestinationType
        Public ExportFormatType As ExportFormatType
        Public ExportFormatOptions As Object

        Public Shared Function CreatePdfFormatOptions() As PdfFormatOptions
            Return New PdfFormatOptions
        End Function

        Public Shared Function CreateCharacterSeparatedValuesFormatOptions() As CharacterSeparatedValuesFormatOptions
            Return New CharacterSeparatedValuesFormatOptions
        End Function
    End Class

    Public Class PdfRtfWordFormatOptions
        Public FirstPageNumber As Integer, LastPageNumber As Integer, UsePageRange As Boolean, PrintOnLoad As Boolean
    End Class

    Public Class PdfFormatOptions
        Inherits PdfRtfWordFormatOptions
        Public CreateBookmarksFromGroupTree As Boolean
    End Class

    Public Class EditableRTFExportFormatOptions
        Inherits PdfRtfWordFormatOptions
        Public InsertPageBreaks As Boolean
    End Class

    Public Class HTMLFormatOptions
        Public FirstPageNumber As Integer, LastPageNumber As Integer, UsePageRange As Boolean
        Public HTMLEnableSeparatedPages As Boolean, HTMLHasPageNavigator As Boolean
        Public HTMLBaseFolderName As String, HTMLFileName As String
    End Class

    Public Class ExcelFormatOptions
        Public ConvertDateValuesToString As Boolean, ExcelAreaGroupNumber As Integer, ExcelAreaType As Integer
        Public ExcelConstantColumnWidth As Double, ExcelTabHasColumnHeadings As Boolean, ExcelUseConstantColumnWidth As Boolean
        Public ExportPageBreaksForEachPage As Boolean, ExportPageHeadersAndFooters As Integer
        Public FirstPageNumber As Integer, LastPageNumber As Integer, ShowGridLines As Boolean, UsePageRange As Boolean
    End Class

    Public Class ExcelDataOnlyFormatOptions
        Public ExcelAreaGroupNumber As Integer, ExcelAreaType As Integer, ExcelConstantColumnWidth As Double
        Public ExcelUseConstantColumnWidth As Boolean, ExportImages As Boolean, ExportObjectFormatting As Boolean
        Public ExportPageHeaderAndPageFooter As Boolean, MaintainColumnAlignment As Boolean, MaintainRelativeObjectPosition As Boolean
        Public ShowGroupOutlines As Boolean, SimplifyPageHeaders As Boolean, UseWorksheetFunctionsForSummaries As Boolean
    End Class

    Public Class CharacterSeparatedValuesFormatOptions
        Public ExportMode As Integer, Delimiter As String, SeparatorText As String = ","
        Public ReportSectionsOption As Integer, GroupSectionsOption As Integer
    End Class

    Public Class TextFormatOptions
        Public CharactersPerInch As Integer, LinesPerPage As Integer
    End Class

    Public Class XmlExportFormatOptions
        Public ExportSelection As Integer
    End Class
End Namespace
