' Calls the native SteamAPI_Init entry point in steam_api.dll and keeps its result, telling
' callers whether the Steam client initialized successfully.
Imports System.Runtime.InteropServices

Friend NotInheritable Class SteamInitializer
    ''' <summary>True if the SteamAPI_Init function worked (Steam is running).</summary>
    Private _isAuthorizedVersion As Boolean

    <DllImport("steam_api.dll", EntryPoint:="SteamAPI_Init")>
    Private Shared Function SteamAPI_Init() As Boolean
    End Function

    Friend Function Initialize() As Boolean

        _isAuthorizedVersion = SteamAPI_Init()

        Return _isAuthorizedVersion

    End Function
End Class
