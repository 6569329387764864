' Part of the stand-in for the XNA Framework 3.1 (which does not run here): ContentManager. Load reads
' <RootDirectory>/<asset>.xnb with the stand-in's ContentReader when such a file (written by the stand-in's
' ContentWriter) exists; otherwise it makes a blank placeholder: a blank texture, a fixed-width font, an effect whose
' parameters exist when asked for, a plate model, or a project object built by its own reader from blank content.
Imports System.IO
Imports Microsoft.Xna.Framework.Graphics

Namespace Microsoft.Xna.Framework.Content

    Public Class ContentManager
        ''' <summary>Bytes of blank content (zeros) a project reader reads a placeholder from.</summary>
        Private Const BlankContentLength As Integer = 65536

        Private ReadOnly _serviceProvider As IServiceProvider
        Private ReadOnly _loaded As New Dictionary(Of String, Object)(StringComparer.Ordinal)
        Private _rootDirectory As String = ""

        Public Sub New(serviceProvider As IServiceProvider)
            _serviceProvider = serviceProvider
        End Sub

        Public ReadOnly Property ServiceProvider As IServiceProvider
            Get
                Return _serviceProvider
            End Get
        End Property

        Public Property RootDirectory As String
            Get
                Return _rootDirectory
            End Get
            Set(value As String)
                _rootDirectory = If(value, "")
            End Set
        End Property

        ''' <summary>The device of the service provider's IGraphicsDeviceService, or Nothing when there is none.</summary>
        Friend ReadOnly Property Device As GraphicsDevice
            Get
                If _serviceProvider Is Nothing Then Return Nothing
                Dim service As IGraphicsDeviceService = TryCast(_serviceProvider.GetService(GetType(IGraphicsDeviceService)), IGraphicsDeviceService)
                If service Is Nothing Then Return Nothing
                Return service.GraphicsDevice
            End Get
        End Property

        ''' <summary>The asset of that name (backslashes and slashes alike); the same name loaded again as the same type
        ''' gives the same object, until Unload.</summary>
        Public Overridable Function Load(Of T)(assetName As String) As T
            If String.IsNullOrEmpty(assetName) Then Throw New ArgumentNullException("assetName")
            Dim key As String = GetType(T).FullName & "|" & assetName.Replace("\"c, "/"c)
            Dim cached As Object = Nothing
            If _loaded.TryGetValue(key, cached) Then Return If(cached Is Nothing, Nothing, DirectCast(cached, T))
            Dim asset As T = ReadAsset(Of T)(assetName)
            _loaded.Add(key, asset)
            Return asset
        End Function

        ''' <summary>Forgets every loaded asset (disposing those that can be), as XNA does.</summary>
        Public Sub Unload()
            For Each asset As Object In _loaded.Values
                Dim disposable As IDisposable = TryCast(asset, IDisposable)
                If disposable IsNot Nothing Then disposable.Dispose()
            Next
            _loaded.Clear()
        End Sub

        Private Function ReadAsset(Of T)(assetName As String) As T
            Dim file As String = FindAssetFile(assetName)
            If file IsNot Nothing Then
                Using stream As FileStream = IO.File.OpenRead(file)
                    If Not IsBuiltByXna(stream) Then
                        Using reader As New ContentReader(Me, stream, assetName)
                            Return reader.ReadObject(Of T)()
                        End Using
                    End If
                End Using
            End If
            Return DirectCast(MakePlaceholder(GetType(T), assetName), T)
        End Function

        ''' <summary>The .xnb file for the asset under RootDirectory, trying the name as given and with "/" for "\";
        ''' Nothing when there is none.</summary>
        Private Function FindAssetFile(assetName As String) As String
            For Each name As String In New String() {assetName, assetName.Replace("\"c, "/"c)}
                Try
                    Dim file As String = Path.Combine(_rootDirectory, name & ".xnb")
                    If IO.File.Exists(file) Then Return file
                Catch ex As ArgumentException
                Catch ex As NotSupportedException
                End Try
            Next
            Return Nothing
        End Function

        ''' <summary>True for a file the real XNA content pipeline built (it starts with "XNB"): the stand-in cannot read
        ''' those, so the asset gets a placeholder. The stream is left at its start.</summary>
        Private Shared Function IsBuiltByXna(stream As Stream) As Boolean
            Dim head(2) As Byte
            Dim count As Integer = stream.Read(head, 0, 3)
            stream.Position = 0
            Return count = 3 AndAlso head(0) = AscW("X"c) AndAlso head(1) = AscW("N"c) AndAlso head(2) = AscW("B"c)
        End Function

        Private Function MakePlaceholder(assetType As Type, assetName As String) As Object
            Dim device As GraphicsDevice = Me.Device
            If assetType Is GetType(Texture2D) Then Return New Texture2D(device, 64, 64)
            If assetType Is GetType(SpriteFont) Then Return New SpriteFont(8, 16)
            If assetType Is GetType(BasicEffect) Then Return New BasicEffect(device, Nothing)
            If assetType Is GetType(Effect) Then Return New Effect(device)
            If assetType Is GetType(Model) Then Return PlaceholderContent.MakePlateModel(device)
            If assetType.Assembly Is GetType(ContentManager).Assembly Then
                Throw New NotSupportedException("The stand-in ContentManager has no placeholder for " & assetType.FullName & ".")
            End If
            ' A project type: its own reader builds it from blank content, where every count and value reads as zero.
            Using reader As New ContentReader(Me, New MemoryStream(New Byte(BlankContentLength - 1) {}, False), assetName)
                Try
                    Return reader.ReadValue(assetType)
                Catch ex As EndOfStreamException
                    Return Nothing
                End Try
            End Using
        End Function
    End Class

End Namespace
