' Holds player settings. The constructor fills in defaults and then overwrites them from
' options.dat in the save folder through TextStateSerializer; if the file is missing, the defaults
' are written out at once. The resolution is an index into the game's supported resolutions, with
' -1 meaning full screen. ApplyDisplayModeIndex pushes that choice to the game's graphics
' settings.
Imports Microsoft.VisualBasic
#Region "Imports"
Imports System
Imports System.IO
Imports Alneren
#End Region

Namespace Coniclysm.IO
<TypeId(Priority.Normal)> _
Friend Class COptions
#Region "Internal Members"
  Friend tutorials As Boolean
  Friend invertY As Boolean
  Friend music As Boolean
  Friend sensitivity As Single
  ''' <summary>
  ''' The player's view settings on the options page, which DrawContext reads and sets.
  ''' </summary>
  Friend fieldOfView As Single
  Friend autosave As Boolean
  Private myResolutionIndex As Integer
#End Region

#Region "New"
  Friend Sub New()
    ' Defaults are set first, so any field the read does not reach keeps its default.
    AssignDefaultValues()
    Load()
  End Sub
#End Region

#Region "Internal Shared"
  ''' <summary>
  ''' ToggleFullScreen flips the current state rather than setting it, so it runs only when the
  ''' current state differs from the option: -1 is full screen, any other value a window.
  ''' </summary>
  Friend Sub ApplyDisplayModeIndex()
    Dim resolution As Microsoft.Xna.Framework.Point = ExceptionReporter.Game.GetResolution(myResolutionIndex)
    ExceptionReporter.Game.Graphics.PreferredBackBufferWidth = resolution.X
    ExceptionReporter.Game.Graphics.PreferredBackBufferHeight = resolution.Y
    ' The back buffer size is applied before any switch between full screen and window.
    ExceptionReporter.Game.Graphics.ApplyChanges()
    If (myResolutionIndex = -1) <> ExceptionReporter.Game.Graphics.IsFullScreen Then
      ExceptionReporter.Game.Graphics.ToggleFullScreen()
    End If
  End Sub

  Friend ReadOnly Property ScreenResolutionAsString() As String
    Get
      If myResolutionIndex = -1 Then
        Return "Full Screen"
      Else
        Dim resolution As Microsoft.Xna.Framework.Point = ExceptionReporter.Game.GetResolution(myResolutionIndex)
        Return "Window " & resolution.X.ToString() & " x " & resolution.Y.ToString()
      End If
    End Get
  End Property

  Friend Property DisplayModeIndex() As Integer
    Get
      Return myResolutionIndex
    End Get
    Set(ByVal value As Integer)
      myResolutionIndex = value
      ' The value wraps around. With 4 supported resolutions, setting 4 gives -1 and setting -2
      ' gives 3, so stepping up or down cycles through -1, 0, 1, 2, 3.
      If myResolutionIndex < -1 Then myResolutionIndex = ExceptionReporter.Game.GetSupportedResolutions().Length - 1
      If myResolutionIndex > ExceptionReporter.Game.GetSupportedResolutions().Length - 1 Then myResolutionIndex = -1
    End Set
  End Property
#End Region

#Region "Private"
  Private ReadOnly Property OptionsFilePath() As String
    Get
      Return Path.Combine(HighScoreManager.GetSaveFolder(), "options.dat")
    End Get
  End Property
#End Region

#Region "Private Instance"
  Private Sub AssignDefaultValues()
    tutorials = True
    invertY = False
    music = True
    sensitivity = 5
    fieldOfView = 5
    autosave = False
    myResolutionIndex = -1
  End Sub

  Private Sub Load()
    If File.Exists(OptionsFilePath) Then
      ' The file is opened outside the Try, so an error while opening it is not caught here.
      Dim optionsFile As New FileStream(OptionsFilePath, FileMode.Open)
      Dim options As New TextStateSerializer
      Try
        ' A failed read is swallowed, and the stream is still closed below.
        options.ReadFromStream(Me, optionsFile)
      Catch
        ' give default values if it fails!
      End Try
      optionsFile.Close()
    Else
      ' On the first run this creates the file with the default values.
      Save()
    End If
  End Sub

  Friend Sub Save()
    ' The folder must exist before FileMode.Create, which makes a new file or truncates an
    ' existing one.
    HighScoreManager.EnsureSaveFolder()
    Dim optionsFile As New FileStream(OptionsFilePath, FileMode.Create)
    Dim options As New TextStateSerializer
    options.WriteToStream(Me, optionsFile)
    optionsFile.Close()
  End Sub
#End Region

End Class
End Namespace
