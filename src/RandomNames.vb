''' <summary>
''' Generates pseudo-random data: integer lists that repeat for a given seed, and pronounceable
''' names built from syllable tables. GenerateName draws from one shared Random, alternating a
''' consonant fragment and a vowel fragment, starting with a consonant, then capitalizes the first
''' letter. GenerateNumbers builds its own Random from the seed, so it shares no state with name
''' generation. The enum of server packet types is declared here, but nothing in this module uses
''' it.
''' </summary>
Friend Module RandomNames

    ''' <summary>
    ''' The first byte of each packet exchanged with the high-score server.
    ''' </summary>
    Public Enum MessageType As Byte
        ''' <summary>
        ''' Values are implicit, so ES_HEADER is 0 and each later member is one more; reordering the
        ''' members changes their byte values.
        ''' </summary>
        ES_HEADER
        ES_CHALLENGE
        ES_CONNECTED
        ES_GETSCOREPLAYER
        ES_GETSCORE
        ES_ADDSCORE
    End Enum

    ''' <summary>
    ''' Creates a list of random numbers based on a seed.
    ''' </summary>
    ''' <param name="seed">The identifier for this list of numbers.</param>
    Public Function GenerateNumbers(ByVal seed As Integer) As Integer()

        ' Equal seeds give equal lists. seed + 2 overflows for seeds above Integer.MaxValue - 2,
        ' which raises OverflowException when integer overflow checks are on.
        Dim gen As New Random(seed + 2)
        ' Next(10, 21) returns 10 to 20, and a VB array bound is the last index, so the list holds
        ' 10 to 20 items; a draw of 15 declares rand_list(14), which has fifteen slots.
        Dim rand_list(gen.Next(10, 21) - 1) As Integer

        Dim num, val As Integer
        For num = 0 To rand_list.Length - 1

            ' Next() is never negative, so entry 0 is the raw draw and each later entry is lowered
            ' by num squared, at most 19 × 19 = 361; a draw of 5 at num 3 stores -4.
            val = gen.Next() - (num * num)
            rand_list(num) = val
        Next

        Return rand_list
    End Function

    ' Shared by every call: Randoms made within one clock tick can share their seed, and so their names.
    Private ReadOnly nameGenerator As New Random

    Public Function GenerateName() As String

        Dim fullname As String = String.Empty

        Dim is_consonant As Boolean = True
        Dim chain_length, i As Integer

        Dim gen As Random = nameGenerator
        ' Next(5) gives 0 to 4, so a name has 2 to 6 fragments: 2 gives consonant plus vowel, and
        ' 5 ends on a consonant.
        chain_length = 2 + gen.Next(5)

        For i = 0 To chain_length - 1
            If is_consonant Then
                fullname &= GetRandomConsonantSound(gen)
                is_consonant = False
            Else
                fullname &= GetRandomVowelSound(gen)
                is_consonant = True
            End If
        Next

        ' Uppercase the first character.
        fullname = fullname(0).ToString.ToUpper & fullname.Substring(1, fullname.Length - 1)

        ' There are at least two fragments and none is empty, so the fullname(0) read above always
        ' exists.
        Return fullname
    End Function

#Region "Syllable Details"
    Private Function GetRandomConsonantSound(ByVal gen As Random) As String
        ' Next(0, 23) gives 0 to 22. Value 22 falls to Case Else, and "gri", "wim" and "sal" each
        ' appear under two values, so those three come up twice as often as the others.
        Select Case gen.Next(0, 23)

            Case 0
                Return "str"
            Case 1
                Return "kym"
            Case 2
                Return "zui"
            Case 3
                Return "nyl"
            Case 4
                Return "wim"
            Case 5
                Return "gri"
            Case 6
                Return "fwer"
            Case 7
                Return "yha"
            Case 8
                Return "yth"
            Case 9
                Return "byp"
            Case 10
                Return "pya"
            Case 11
                Return "mok"
            Case 12
                Return "sal"
            Case 13
                Return "sey"
            Case 14
                Return "sal"
            Case 15
                Return "shi"
            Case 16
                Return "sla"
            Case 17
                Return "thu"
            Case 18
                Return "eth"
            Case 19
                Return "glin"
            Case 20
                Return "gyn"
            Case 21
                Return "wim"
            Case Else
                Return "gri"
        End Select
    End Function

    Private Function GetRandomVowelSound(ByVal gen As Random) As String
        ' Next(0, 11) gives 0 to 10, so Case Else takes exactly value 10 and all eleven fragments
        ' are equally likely.
        Select Case gen.Next(0, 11)

            Case 0
                Return "oo"
            Case 1
                Return "ai"
            Case 2
                Return "au"
            Case 3
                Return "ee"
            Case 4
                Return "ey"
            Case 5
                Return "ii"
            Case 6
                Return "oa"
            Case 7
                Return "ow"
            Case 8
                Return "ua"
            Case 9
                Return "io"
            Case Else
                Return "eu"
        End Select
    End Function
#End Region

End Module ' RandomNames
