' Flat record of one report action: the report file and type, database logon details, parameter
' and saved-data switches, the action to run, one option object per way of showing or delivering
' the report, and logging settings, copied unchecked by the constructor.
Namespace Common
''' <summary>
''' Serializing an actionList also serializes the four option objects it holds. That works because
''' each of those option classes is marked Serializable as well; a new field of a non-serializable
''' type would make serialization throw.
''' </summary>
<Serializable()> _
Public Class actionList
    Public ID As Integer
    Public DisplayName As String
    Public FileName As String
    Public FileType As String
    Public DatabaseLogin As Boolean
    Public DatabaseMulti As Boolean
    Public DatabaseUser As String
    Public DatabasePassword As String
    Public DatabaseDB As String
    Public DatabaseServer As String
    Public ParametersSpecified As Boolean
    Public DiscardSavedData As Boolean
    ''' <summary>
    ''' In the example runner only "E-mail", "Save" and "Print" start a delivery; any other value,
    ''' Nothing included, leaves the result False and counts as a failure.
    ''' </summary>
    Public Action As String
    Public ViewerOptions As viewerOptionList
    Public EmailOptions As emailOptionList
    Public SaveOptions As saveOptionList
    Public PrintOptions As printOptionList
    Public LoggingEnabled As Boolean
    Public LogDirectory As String
    Public LogFileName As String

    Public Sub New(ByVal ID As Integer, ByVal DisplayName As String, ByVal FileName As String, ByVal FileType As String, _
                   ByVal DatabaseLogin As Boolean, ByVal DatabaseMulti As Boolean, ByVal DatabaseUser As String, ByVal DatabasePassword As String, _
                   ByVal DatabaseDB As String, ByVal DatabaseServer As String, ByVal ParametersSpecified As Boolean, ByVal DiscardSavedData As Boolean, _
                   ByVal Action As String, ByVal ViewerOptions As viewerOptionList, ByVal EmailOptions As emailOptionList, _
                   ByVal SaveOptions As saveOptionList, ByVal PrintOptions As printOptionList, _
                   ByVal LoggingEnabled As Boolean, ByVal LogDirectory As String, ByVal LogFileName As String)
        Me.ID = ID
        Me.DisplayName = DisplayName
        Me.FileName = FileName
        Me.FileType = FileType
        Me.DatabaseLogin = DatabaseLogin
        Me.DatabaseMulti = DatabaseMulti
        Me.DatabaseUser = DatabaseUser
        Me.DatabasePassword = DatabasePassword
        Me.DatabaseDB = DatabaseDB
        Me.DatabaseServer = DatabaseServer
        Me.ParametersSpecified = ParametersSpecified
        Me.DiscardSavedData = DiscardSavedData
        Me.Action = Action
        Me.ViewerOptions = ViewerOptions
        Me.EmailOptions = EmailOptions
        Me.SaveOptions = SaveOptions
        Me.PrintOptions = PrintOptions
        Me.LoggingEnabled = LoggingEnabled
        Me.LogDirectory = LogDirectory
        Me.LogFileName = LogFileName
    End Sub
End Class
End Namespace
