Imports Coniclysm.HighScores

Friend Module HighScoreManager

#Region "Singleton Construct"
    Friend _highScoreStore As New HighScoreService
    Friend _currentHighScores As CHighScores = Nothing
#End Region

#Region "Singleton Access"

    Private m_highscores As CHighScores = Nothing
    Private m_best_score As CEntryData = Nothing

    Friend _gameOptions As New Coniclysm.IO.COptions

    ' -- Global Access Calls -- '
    Friend Function GetStoredEntry() As CEntryData
        Return _highScoreStore.GetEntryData
    End Function

    ''' <summary>
    ''' This will return the global high scores holder.
    ''' </summary>
    Friend Function GetHighScores() As CHighScores

        If m_highscores Is Nothing Then
            LoadScores()
        End If

        Return m_highscores
    End Function

    Friend Function GetPlayerEntry() As CEntryData

        If m_best_score Is Nothing Then
            LoadScores()
        End If

        Return m_best_score
    End Function

    ''' <summary>
    ''' Replaces both holders before reading, so calling this again drops any unsaved in-memory
    ''' changes.
    ''' </summary>
    Friend Sub LoadScores()

        ' These defaults must match the fallback built in the Catch below.
        m_highscores = New CHighScores(CHighScores.ESort.score, 10)
        m_best_score = New CEntryData(Nothing, GetStoredEntry.Name, 40)

        Dim full_path As String = System.IO.Path.Combine(GetSaveFolder, StringResolver.Lookup(1016160496))
        If Not System.IO.File.Exists(full_path) Then
            ' Do not do anything.
        Else
            Dim fstream = System.IO.File.Open(full_path, System.IO.FileMode.Open)

            Try
                ' If a Read throws, the Using disposes the reader and closes the file before the
                ' Catch runs, so the delete below can proceed.
                Using reader As New System.IO.BinaryReader(fstream)
                    ' Read order must match WriteScores: the list first, then the player's best.
                    m_highscores.Read(reader)
                    m_best_score.Read(reader)

                    reader.Close()
                End Using
            Catch
                ' The file may have become corrupted, or it is a faulty entry
                ' (from a past version of the game, or quick development). Remove the file and create a new one.
                System.IO.File.Delete(full_path)
                m_highscores = New CHighScores(CHighScores.ESort.score, 10)
                m_best_score = New CEntryData(Nothing, GetStoredEntry.Name, 40)
            End Try
        End If
    End Sub

    Private Sub WriteScores()
        ' File.Open throws if the folder is missing, so create it first. FileMode.Create truncates
        ' any old file.
        EnsureSaveFolder()
        Dim full_path As String = System.IO.Path.Combine(GetSaveFolder, StringResolver.Lookup(1016160496))
        Dim fstream = System.IO.File.Open(full_path, System.IO.FileMode.Create)

        Using writer As New System.IO.BinaryWriter(fstream)
            m_highscores.Write(writer)
            m_best_score.Write(writer)

            writer.Flush()
            writer.Close()
        End Using
    End Sub

    ''' <summary>
    ''' _currentHighScores is separate from the file-backed list that GetHighScores returns, and
    ''' only this method and RefreshScores set it.
    ''' </summary>
    Friend Function SubmitScore(ByVal entry As CEntryData) As Integer
        Dim entry_index As Integer
        Dim new_scores As CHighScores
        _highScoreStore.AddToScores(entry, entry_index, new_scores)

        ' A nothing here indicates that this is not a high score.
        If Not new_scores Is Nothing Then
            _currentHighScores = new_scores
        End If

        Return entry_index
    End Function

    ''' <summary>
    ''' Reloads the scores if they somehow changed between getting the scores.
    ''' </summary>
    Friend Sub RefreshScores()

        Dim new_scores As CHighScores = _highScoreStore.GetHighScores
        If Not new_scores Is Nothing Then
            _currentHighScores = new_scores
        End If
    End Sub

    ''' <summary>
    ''' The top level directory.
    ''' </summary>
    ''' <returns></returns>
    Friend Function GetSaveFolder() As String
        ' Joined with & rather than Path.Combine, so the looked-up suffix must carry its own
        ' leading separator.
        Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & StringResolver.Lookup(1016160413)
    End Function

    Friend Sub EnsureSaveFolder()
        ' CreateDirectory does nothing when the folder already exists, so this can run before
        ' every write.
        System.IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Saved Games")
        System.IO.Directory.CreateDirectory(GetSaveFolder)
    End Sub

    Friend Sub AddScore(ByVal entry As CEntryData)

        ' Add the entry to the high scores.
        GetHighScores.Add(entry)

        ' WriteScores needs both holders set. If they were not, the GetHighScores call above ran
        ' LoadScores.
        WriteScores()
    End Sub

    ''' <summary>
    ''' Performs a registration of the player's highest statistics.
    ''' </summary>
    ''' <param name="entry">The best score to save into the file to use later.</param>
    Friend Sub StorePlayerBest(ByVal entry As CEntryData)

        ' Passes the best score of the entry to "best score" (passed by reference).
        entry.SaveBestTo(GetPlayerEntry)

        ' The whole file, list included, is rewritten. GetPlayerEntry above has loaded both
        ' holders if needed.
        WriteScores()
    End Sub
#End Region

End Module ' HighScoreManager
