' Serializable set of viewer switches: which toolbar controls appear, drill-down and group tree,
' the starting zoom, open-as and send-as shortcuts, full-screen display and timed refresh with its
' speed value, all copied unchecked by the constructor.
Namespace Common
<Serializable()> _
Public Class viewerOptionList
    Public NavigationControls As Boolean
    Public GoToPageButton As Boolean
    Public PrintButton As Boolean
    Public ExportButton As Boolean
    Public ZoomControl As Boolean
    Public CloseButton As Boolean
    Public RefreshButton As Boolean
    Public SearchButton As Boolean
    Public DrillDown As Boolean
    Public GroupTree As Boolean
    ''' <summary>
    ''' DefaultZoomLevel and TimedRefreshSpeed are the only Integer fields; neither has a range
    ''' check, so zero or negative numbers are stored as given.
    ''' </summary>
    Public DefaultZoomLevel As Integer
    Public OpenAsPDF As Boolean
    Public OpenAsXLS As Boolean
    Public SendAsEmail As Boolean
    Public SendAsHTMLEmail As Boolean
    Public ViewFullscreen As Boolean
    Public TimedRefresh As Boolean
    Public TimedRefreshSpeed As Integer

    ''' <summary>
    ''' The constructor takes sixteen Booleans and two Integers by position; since most neighbours
    ''' are Booleans, two swapped arguments compile and silently flip the wrong switch.
    ''' </summary>
    Public Sub New(ByVal NavigationControls As Boolean, ByVal GoToPageButton As Boolean, ByVal PrintButton As Boolean, ByVal ExportButton As Boolean, _
                   ByVal ZoomControl As Boolean, ByVal CloseButton As Boolean, ByVal RefreshButton As Boolean, ByVal SearchButton As Boolean, _
                   ByVal DrillDown As Boolean, ByVal GroupTree As Boolean, ByVal DefaultZoomLevel As Integer, ByVal OpenAsPDF As Boolean, _
                   ByVal OpenAsXLS As Boolean, ByVal SendAsEmail As Boolean, ByVal SendAsHTMLEmail As Boolean, ByVal ViewFullscreen As Boolean, _
                   ByVal TimedRefresh As Boolean, ByVal TimedRefreshSpeed As Integer)
        Me.NavigationControls = NavigationControls
        Me.GoToPageButton = GoToPageButton
        Me.PrintButton = PrintButton
        Me.ExportButton = ExportButton
        Me.ZoomControl = ZoomControl
        Me.CloseButton = CloseButton
        Me.RefreshButton = RefreshButton
        Me.SearchButton = SearchButton
        Me.DrillDown = DrillDown
        Me.GroupTree = GroupTree
        Me.DefaultZoomLevel = DefaultZoomLevel
        Me.OpenAsPDF = OpenAsPDF
        Me.OpenAsXLS = OpenAsXLS
        Me.SendAsEmail = SendAsEmail
        Me.SendAsHTMLEmail = SendAsHTMLEmail
        Me.ViewFullscreen = ViewFullscreen
        Me.TimedRefresh = TimedRefresh
        Me.TimedRefreshSpeed = TimedRefreshSpeed
    End Sub
End Class
End Namespace
