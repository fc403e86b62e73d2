''' <summary>
''' Converts text written in Cyrillic or Latin letters between five character sets: three
''' single-byte sets (YUASCI, MSDOS852, MSDOS855) and Unicode Latin and Cyrillic. The constructor
''' builds two tables. HT maps each listed Cyrillic letter, its Latin counterpart and the YUASCI
''' punctuation escapes to a shared row index. Each aChars row holds that letter's code in every
''' set, with uppercase rows UpperOffset above their lowercase ones. Convert takes text passed in or
''' stored through Text, optionally runs DoSplit and then DoMerge over it, and then replaces each
''' character found in HT by its row's code for CodePageTo, leaving other characters as they are.
''' Split, Merge and KeepLength must be set before Convert is called.
''' </summary>
Public Class HillConversion

#Region "Const"
    'Offset for upper char in the array
    Private Const UpperOffset = 34
#End Region

#Region "Properties"
    'Current codepage
    Private m_CodePageFrom As CharType
    ''' <summary>
    ''' The aTabela loop relies on these members keeping the values 0 to 4 in this order.
    ''' </summary>
    Enum CharType As Long
        'Yugoslavian ASCII
        ctpYUASCI
        'Latin UNICODE
        ctpUNICODELATIN
        'Cyrilic UNICODE
        ctpUNICODECYRILIC
        'HRIS MSDOS852
        ctpMSDOS852
        'HRIS MSDOS855
        ctpMSDOS855
    End Enum
    'Get / set codepage, Return TranlatedText 
    Public Property CodePageFrom() As CharType
        Get
            Return m_CodePageFrom
        End Get
        Set(ByVal Value As CharType)
            m_CodePageFrom = Value
        End Set
    End Property
    'Translate to codepage
    Private m_CodePageTo As CharType
    Public Property CodePageTo() As CharType
        Get
            Return m_CodePageTo
        End Get
        Set(ByVal Value As CharType)
            m_CodePageTo = Value
        End Set
    End Property
    'Split diglas
    Private m_bSplit As Boolean
    Public WriteOnly Property Split() As Boolean
        Set(ByVal Value As Boolean)
            m_bSplit = Value
        End Set
    End Property
    'Merge diglas
    Private m_bMerge As Boolean
    Public WriteOnly Property Merge() As Boolean
        Set(ByVal Value As Boolean)
            m_bMerge = Value
        End Set
    End Property
    'Keep length
    Private m_bKeepLength As Boolean
    ''' <summary>
    ''' Read by both DoSplit and DoMerge: when set, splitting is skipped and each merge is padded
    ''' with an extra space.
    ''' </summary>
    Public WriteOnly Property KeepLength() As Boolean
        Set(ByVal Value As Boolean)
            m_bKeepLength = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds the text Convert works on; Convert overwrites it with the split or merged form.
    ''' </summary>
    Private m_sText As String
    Public WriteOnly Property Text() As String
        Set(ByVal Value As String)
            m_sText = Value
        End Set
    End Property
    ''' <summary>
    ''' Rebuilt from empty on every Convert call, which also returns it.
    ''' </summary>
    Private m_sConverted As String
    Public ReadOnly Property Converted() As String
        Get
            Return m_sConverted
        End Get
    End Property
#End Region

#Region "Hashtables"
    'Input translation
    Dim HT As Hashtable
    'Split diglas
    Dim HTSplit As Hashtable
    'Merge diglas
    Dim HTMerge As Hashtable
#End Region

#Region "Chars array"
    ''' <summary>
    ''' One row of the letter table: the code of a single letter in each of the five character sets,
    ''' stored as numbers and turned into characters by Convert with Chr or ChrW.
    ''' </summary>
    Private Structure CharArray
        Friend ctpYUASCI As Long
        Friend ctpUNICODELATIN As Long
        Friend ctpUNICODECYRILIC As Long
        Friend ctpMSDOS852 As Long
        Friend ctpMSDOS855 As Long

        ''' <summary>
        ''' Picks the field named like the enum member; a value outside the five members matches no
        ''' case, and the function returns 0.
        ''' </summary>
        Friend Function GetCode(ByVal eValue As CharType) As Long
            Select Case eValue
                'MSDOS852
                Case CharType.ctpMSDOS852
                    Return ctpMSDOS852
                    'MSDOS855
                Case CharType.ctpMSDOS855
                    Return ctpMSDOS855
                    'UNICODE Cirilic
                Case CharType.ctpUNICODECYRILIC
                    Return ctpUNICODECYRILIC
                    'UNICODE Latinic
                Case CharType.ctpUNICODELATIN
                    Return ctpUNICODELATIN
                    'YUASCI
                Case CharType.ctpYUASCI
                    Return ctpYUASCI
            End Select
        End Function
    End Structure
    'Chars array
    Dim aChars(67) As CharArray
    'Chars tabela
    Dim aTabela(67, 4) As Long
#End Region

    ''' <summary>
    ''' Both tables must exist before Convert or Proba runs, since each reads HT and aChars.
    ''' </summary>
    Public Sub New()
        InitializeHashTables()
        InitializeArrayTables()
    End Sub

    ''' <summary>
    ''' Looks up the Cyrillic capital А (row 34) and returns its Unicode Cyrillic code &amp;H410,
    ''' implicitly turned into the text "1040".
    ''' </summary>
    Public Function Proba() As String
        Return aChars(HT("А")).GetCode(CharType.ctpUNICODECYRILIC)
    End Function

    ''' <summary>
    ''' An empty sText keeps the text stored earlier, and -1 keeps the current CodePageTo. DoSplit
    ''' and DoMerge write back into m_sText, so a later call without sText works on the already
    ''' split or merged text. If no text was ever set, m_sText is Nothing and reading its Length in
    ''' the loop fails.
    ''' </summary>
    Public Function Convert(Optional ByVal sText As String = "", Optional ByVal eCodePageTo As CharType = -1) As String

        'Check conversion codepage
        If eCodePageTo <> -1 Then CodePageTo = eCodePageTo


        'If string not equal "" then work only with that string else with m_sText
        If sText <> "" Then
            Text = sText
        End If

        Dim i As Integer
        ' Splitting turns a Cyrillic digraph letter into two Cyrillic letters, while merging
        ' matches only Latin pairs, so the two steps act on different scripts.
        If m_bSplit Then
            m_sText = DoSplit(m_sText)
        End If

        If m_bMerge Then
            m_sText = DoMerge(m_sText)
        End If

        m_sConverted = ""

        ' Each character that HT knows is replaced by its row's code for the target set. For
        ' example, with CodePageTo = ctpUNICODELATIN, "Ж" gives row 41, whose Unicode Latin code
        ' 381 becomes "Ž" through ChrW.
        For i = 0 To m_sText.Length - 1

            'Check if HT contains key
            If HT.ContainsKey(m_sText(i).ToString()) Then
                Select Case m_CodePageTo
                    ' The single-byte sets go through Chr, whose result for codes above 127
                    ' depends on the system's ANSI code page; the Unicode sets use ChrW, which
                    ' takes the code point as is. With ctpYUASCI, "ж" gives row 7 and code 96, the
                    ' character "`".
                    Case CharType.ctpYUASCI, CharType.ctpMSDOS852, CharType.ctpMSDOS855
                        m_sConverted += Chr(aChars(HT(m_sText(i).ToString())).GetCode(m_CodePageTo))
                    Case Else
                        m_sConverted += ChrW(aChars(HT(m_sText(i).ToString())).GetCode(m_CodePageTo))
                End Select
            Else
                ' Characters without an HT key, such as digits, spaces and punctuation other than
                ' the escapes, are copied unchanged.
                m_sConverted += m_sText(i).ToString()
            End If

        Next

        Return m_sConverted
    End Function

    ''' <summary>
    ''' Values are aChars rows, and a Cyrillic letter shares its row with its Latin counterpart, so
    ''' either converts to the other. Hashtable.Add throws on a repeated key, so every key added
    ''' here must be distinct; "А" and "A" are different characters.
    ''' </summary>
    Private Sub InitializeHashTables()

        HT = New Hashtable()

        'Cyrilic upper chars
        HT.Add("А", UpperOffset)
        HT.Add("Б", 35)
        HT.Add("В", 36)
        HT.Add("Г", 37)
        HT.Add("Д", 38)
        HT.Add("Ђ", 39)
        HT.Add("Е", 40)
        HT.Add("Ж", 41)
        HT.Add("З", 42)
        HT.Add("И", 43)
        HT.Add("Ј", 44)
        HT.Add("К", 45)
        HT.Add("Л", 46)
        HT.Add("Љ", 47)
        HT.Add("М", 48)
        HT.Add("Н", 49)
        HT.Add("Њ", 50)
        HT.Add("О", 51)
        HT.Add("П", 52)
        HT.Add("Р", 53)
        HT.Add("С", 54)
        HT.Add("Т", 55)
        HT.Add("Ћ", 56)
        HT.Add("У", 57)
        HT.Add("Ф", 58)
        HT.Add("Х", 59)
        HT.Add("Ц", 60)
        HT.Add("Ч", 61)
        HT.Add("Џ", 62)
        HT.Add("Ш", 63)

        'Cyrilic low chars
        HT.Add("а", 0)
        HT.Add("б", 1)
        HT.Add("в", 2)
        HT.Add("г", 3)
        HT.Add("д", 4)
        HT.Add("ђ", 5)
        HT.Add("е", 6)
        HT.Add("ж", 7)
        HT.Add("з", 8)
        HT.Add("и", 9)
        HT.Add("ј", 10)
        HT.Add("к", 11)
        HT.Add("л", 12)
        HT.Add("љ", 13)
        HT.Add("м", 14)
        HT.Add("н", 15)
        HT.Add("њ", 16)
        HT.Add("о", 17)
        HT.Add("п", 18)
        HT.Add("р", 19)
        HT.Add("с", 20)
        HT.Add("т", 21)
        HT.Add("ћ", 22)
        HT.Add("у", 23)
        HT.Add("ф", 24)
        HT.Add("х", 25)
        HT.Add("ц", 26)
        HT.Add("ч", 27)
        HT.Add("џ", 28)
        HT.Add("ш", 29)

        'Latinic upper chars
        HT.Add("A", UpperOffset)
        HT.Add("B", 35)
        HT.Add("V", 36)
        HT.Add("G", 37)
        HT.Add("D", 38)
        HT.Add("Đ", 39)
        HT.Add("E", 40)
        HT.Add("Ž", 41)
        HT.Add("Z", 42)
        HT.Add("I", 43)
        HT.Add("J", 44)
        HT.Add("K", 45)
        HT.Add("L", 46)
        ' Rows 47 (Љ) and 50 (Њ) have no single Latin key here; the pairs LJ and NJ reach them
        ' only through HTMerge, and the same holds for rows 13, 16, 28 and 62.
        HT.Add("M", 48)
        HT.Add("N", 49)
        HT.Add("O", 51)
        HT.Add("P", 52)
        HT.Add("R", 53)
        HT.Add("S", 54)
        HT.Add("T", 55)
        HT.Add("Ć", 56)
        HT.Add("U", 57)
        HT.Add("F", 58)
        HT.Add("H", 59)
        HT.Add("C", 60)
        HT.Add("Č", 61)
        HT.Add("Š", 63)
        ' Q, W, X and Y use rows 64-67 and 30-33, which no Cyrillic letter shares.
        HT.Add("Q", 64)
        HT.Add("W", 65)
        HT.Add("X", 66)
        HT.Add("Y", 67)

        'Latinic lower chars
        HT.Add("a", 0)
        HT.Add("b", 1)
        HT.Add("v", 2)
        HT.Add("g", 3)
        HT.Add("d", 4)
        HT.Add("đ", 5)
        HT.Add("e", 6)
        HT.Add("ž", 7)
        HT.Add("z", 8)
        HT.Add("i", 9)
        HT.Add("j", 10)
        HT.Add("k", 11)
        HT.Add("l", 12)
        HT.Add("m", 14)
        HT.Add("n", 15)
        HT.Add("o", 17)
        HT.Add("p", 18)
        HT.Add("r", 19)
        HT.Add("s", 20)
        HT.Add("t", 21)
        HT.Add("ć", 22)
        HT.Add("u", 23)
        HT.Add("f", 24)
        HT.Add("h", 25)
        HT.Add("c", 26)
        HT.Add("č", 27)
        HT.Add("š", 29)
        HT.Add("q", 30)
        HT.Add("w", 31)
        HT.Add("x", 32)
        HT.Add("y", 33)

        'LatinUnicode acute escape for Č, dž, đ, š...
        HT.Add("`", 7) 'ž
        ' Each YUASCI escape character points to the row of the letter it stands for, so such
        ' punctuation in any input is converted as that letter.
        HT.Add("^", 61) 'Č
        HT.Add("~", 27) 'č
        HT.Add("@", 41) 'Ž
        HT.Add("}", 22) 'ć
        HT.Add("]", 56) 'Ć
        HT.Add("|", 5) 'đ
        HT.Add("\", 39) 'Đ
        HT.Add("{", 29) 'š
        HT.Add("[", 63) 'Š

        'Init SplitHT
        HTSplit = New Hashtable()

        ' Values are two letters that HT knows one by one, so Convert's loop maps each separately,
        ' as in л (row 12) and ј (row 10).
        HTSplit.Add("љ", "лј")
        HTSplit.Add("њ", "нј")
        HTSplit.Add("џ", "дж")

        HTSplit.Add("Љ", "ЛЈ")
        HTSplit.Add("Њ", "НЈ")
        HTSplit.Add("Џ", "ДЖ")

        'Init MergeHT
        HTMerge = New Hashtable()

        ' Values are aChars rows of the single digraph letter; "d`" and "D@" use the YUASCI
        ' escapes for ž and Ž, so escaped input merges as well.
        HTMerge.Add("lj", 13)
        HTMerge.Add("nj", 16)
        HTMerge.Add("dž", 28)
        HTMerge.Add("d`", 28)
        HTMerge.Add("LJ", 47)
        HTMerge.Add("NJ", 50)
        HTMerge.Add("DŽ", 62)
        HTMerge.Add("D@", 62)
    End Sub

    ''' <summary>
    ''' Fills aChars with 68 rows, lowercase 0-33 and uppercase 34-67, matching the rows HT uses,
    ''' then copies them into aTabela. Each row's arguments are in the order YUASCI, Unicode Latin,
    ''' Unicode Cyrillic, MSDOS852, MSDOS855.
    ''' </summary>
    Private Sub InitializeArrayTables()
        Dim i As Integer
        Dim j As Integer

        'Init aChars
        With aChars
            .SetValue(InitializeCharArray(97, 97, &H430, 97, &HA0), 0)
            .SetValue(InitializeCharArray(98, 98, &H431, 98, &HA2), 1)
            .SetValue(InitializeCharArray(118, 118, &H432, 118, &HEB), 2)
            .SetValue(InitializeCharArray(103, 103, &H433, 103, &HAC), 3)
            .SetValue(InitializeCharArray(100, 100, &H434, 100, &HA6), 4)
            ' Letters with a diacritic have a distinct code in every set, and their YUASCI code is
            ' the escape character that HT maps back to the same row, here 124, "|", to row 5.
            .SetValue(InitializeCharArray(124, 273, &H452, &HD0, &H80), 5)
            .SetValue(InitializeCharArray(101, 101, &H435, 101, &HA8), 6)
            .SetValue(InitializeCharArray(96, 382, &H436, &HA7, &HE9), 7)
            .SetValue(InitializeCharArray(122, 122, &H437, 122, &HF3), 8)
            .SetValue(InitializeCharArray(105, 105, &H438, 105, &HB7), 9)
            .SetValue(InitializeCharArray(106, 106, &H458, 106, &H8E), 10)
            .SetValue(InitializeCharArray(107, 107, &H43A, 107, &HC6), 11)
            .SetValue(InitializeCharArray(108, 108, &H43B, 108, &HD0), 12)
            ' Row 13 repeats row 12's 108 in the Latin-script sets, so without Split a lone "љ"
            ' comes out as a single "l".
            .SetValue(InitializeCharArray(108, 108, &H459, 108, &H90), 13)
            .SetValue(InitializeCharArray(109, 109, &H43C, 109, &HD2), 14)
            .SetValue(InitializeCharArray(110, 110, &H43D, 110, &HD4), 15)
            .SetValue(InitializeCharArray(110, 110, &H45A, 110, &H92), 16)
            .SetValue(InitializeCharArray(111, 111, &H43E, 111, &HD6), 17)
            .SetValue(InitializeCharArray(112, 112, &H43F, 112, &HD8), 18)
            .SetValue(InitializeCharArray(114, 114, &H440, 114, &HE1), 19)
            .SetValue(InitializeCharArray(115, 115, &H441, 115, &HE3), 20)
            .SetValue(InitializeCharArray(116, 116, &H442, 116, &HE5), 21)
            .SetValue(InitializeCharArray(125, 263, &H45B, &H86, &H94), 22)
            .SetValue(InitializeCharArray(117, 117, &H443, 117, &HE7), 23)
            .SetValue(InitializeCharArray(102, 102, &H444, 102, &HAA), 24)
            .SetValue(InitializeCharArray(104, 104, &H445, 104, &HB5), 25)
            .SetValue(InitializeCharArray(99, 99, &H446, 99, &HA4), 26)
            .SetValue(InitializeCharArray(126, 269, &H447, &H9F, &HFB), 27)
            .SetValue(InitializeCharArray(100, 100, &H45F, 100, &H9A), 28)
            .SetValue(InitializeCharArray(123, 353, &H448, &HE7, &HF5), 29)
            ' Rows 30-33 carry the same code in every set, so q, w, x and y come out unchanged.
            .SetValue(InitializeCharArray(113, 113, 113, 113, 113), 30)
            .SetValue(InitializeCharArray(119, 119, 119, 119, 119), 31)
            .SetValue(InitializeCharArray(120, 120, 120, 120, 120), 32)
            .SetValue(InitializeCharArray(121, 121, 121, 121, 121), 33)

            ' Each uppercase row sits exactly UpperOffset (34) rows after its lowercase form, the
            ' same spacing HT uses.
            .SetValue(InitializeCharArray(65, 65, &H410, 65, &HA1), UpperOffset)
            .SetValue(InitializeCharArray(66, 66, &H411, 66, &HA3), 35)
            .SetValue(InitializeCharArray(86, 86, &H412, 86, &HEC), 36)
            .SetValue(InitializeCharArray(71, 71, &H413, 71, &HAD), 37)
            .SetValue(InitializeCharArray(68, 68, &H414, 68, &HA7), 38)
            .SetValue(InitializeCharArray(92, 272, &H402, &HD1, &H81), 39)
            .SetValue(InitializeCharArray(69, 69, &H415, 69, &HA9), 40)
            .SetValue(InitializeCharArray(64, 381, &H416, &HA6, &HEA), 41)
            .SetValue(InitializeCharArray(90, 90, &H417, 90, &HF4), 42)
            .SetValue(InitializeCharArray(73, 73, &H418, 73, &HB8), 43)
            .SetValue(InitializeCharArray(74, 74, &H408, 74, &H8F), 44)
            .SetValue(InitializeCharArray(75, 75, &H41A, 75, &HC7), 45)
            .SetValue(InitializeCharArray(76, 76, &H41B, 76, &HD1), 46)
            .SetValue(InitializeCharArray(76, 76, &H409, 76, &H91), 47)
            .SetValue(InitializeCharArray(77, 77, &H41C, 77, &HD3), 48)
            .SetValue(InitializeCharArray(78, 78, &H41D, 78, &HD5), 49)
            .SetValue(InitializeCharArray(78, 78, &H40A, 78, &H93), 50)
            .SetValue(InitializeCharArray(79, 79, &H41E, 79, &HD7), 51)
            .SetValue(InitializeCharArray(80, 80, &H41F, 80, &HDD), 52)
            .SetValue(InitializeCharArray(82, 82, &H420, 82, &HE2), 53)
            .SetValue(InitializeCharArray(83, 83, &H421, 83, &HE4), 54)
            .SetValue(InitializeCharArray(84, 84, &H422, 84, &HE6), 55)
            .SetValue(InitializeCharArray(93, 262, &H40B, &H8F, &H95), 56)
            .SetValue(InitializeCharArray(85, 85, &H423, 85, &HE8), 57)
            .SetValue(InitializeCharArray(70, 70, &H424, 70, &HAB), 58)
            .SetValue(InitializeCharArray(72, 72, &H425, 72, &HB6), 59)
            .SetValue(InitializeCharArray(67, 67, &H426, 67, &HA5), 60)
            .SetValue(InitializeCharArray(94, 268, &H427, &HAC, &HFC), 61)
            .SetValue(InitializeCharArray(68, 68, &H40F, 68, &H9B), 62)
            .SetValue(InitializeCharArray(91, 352, &H428, &HE6, &HF6), 63)
            .SetValue(InitializeCharArray(81, 81, 81, 81, 81), 64)
            .SetValue(InitializeCharArray(87, 87, 87, 87, 87), 65)
            .SetValue(InitializeCharArray(88, 88, 88, 88, 88), 66)
            .SetValue(InitializeCharArray(89, 89, 89, 89, 89), 67)
        End With

        'Set aTabela
        For i = 0 To aChars.Length - 1
            ' j runs over the enum values, which also serve as aTabela's column index.
            For j = CharType.ctpYUASCI To CharType.ctpMSDOS855
                With aTabela
                    .SetValue(aChars(i).GetCode(j), i, j)
                End With
            Next
        Next
    End Sub

    'Fast creating of CharArray structure
    Private Function InitializeCharArray(ByVal lYUASCI As Long, ByVal lUNICODELATIN As Long, _
                                        ByVal lUNICODECYRILIC As Long, ByVal lMSDOS852 As Long, _
                                        ByVal lMSDOS855 As Long) As CharArray
        ' Works on the function's implicit return variable; a new structure starts with all fields
        ' 0, and each is then set from its argument.
        With InitializeCharArray
            .ctpMSDOS852 = lMSDOS852
            .ctpMSDOS855 = lMSDOS855
            .ctpUNICODECYRILIC = lUNICODECYRILIC
            .ctpUNICODELATIN = lUNICODELATIN
            .ctpYUASCI = lYUASCI
        End With
    End Function

    ''' <summary>
    ''' Replaces each Latin pair from HTMerge by the single character that the matching row gives
    ''' for CodePageTo.
    ''' </summary>
    Private Function DoMerge(Optional ByVal sString As String = "") As String

        ' Convert passes m_sText itself, so this assignment leaves the input as it was.
        If sString <> "" Then
            sString = m_sText
        End If

        Dim i As Integer
        ' Each merge shortens the text by one, so a space is added after the next space at or
        ' beyond the pair to restore the length and keep later words in their columns. With a
        ' Cyrillic target, "ljubav ide" becomes "љubav  ide", still 10 characters.
        If m_bKeepLength Then
            For Each sKey As String In HTMerge.Keys
                i = 0
                Do
                    i = sString.IndexOf(sKey, i)
                    If (i >= 0) Then
                        ' If no space follows the pair, j is -1 and no padding is added, so that
                        ' merge shortens the text.
                        Dim j As Integer = sString.IndexOf(" ", i + 2)

                        If (j > 0) Then
                            sString = sString.Substring(0, j + 1) + " " + sString.Substring(j + 1)
                        End If

                        ' The search then resumes at i, where the new single character now stands.
                        sString = sString.Substring(0, i) & _
                        ChrW(aChars(HTMerge(sKey)).GetCode(m_CodePageTo)) & sString.Substring(i + 2)
                    End If
                Loop While (i >= 0)
            Next
        Else
            ' Replace swaps every occurrence of the pair at once, and the merged character then
            ' passes through Convert's loop. With ctpUNICODECYRILIC, "nj" becomes "њ" (row 16,
            ' &H45A), which HT maps back to row 16, giving the same character.
            For Each sKey As String In HTMerge.Keys
                If sString.IndexOf(sKey) >= 0 Then
                    sString = sString.Replace(sKey, ChrW(aChars(HTMerge(sKey)).GetCode(m_CodePageTo)))
                End If
            Next
        End If
        Return sString
    End Function

    ''' <summary>
    ''' Replaces each Cyrillic digraph letter from HTSplit by two letters, so with a Latin target
    ''' "љ" becomes "лј" and then "lj" in Convert's loop.
    ''' </summary>
    Private Function DoSplit(Optional ByVal sString As String = "")

        ' Convert passes m_sText itself, so this assignment leaves the input as it was.
        If sString <> "" Then
            sString = m_sText
        End If

        ' With KeepLength set nothing is split, because each split would add a character; the text
        ' is returned as given.
        If m_bKeepLength Then
        Else
            'Check KeyValuePairs from HTSplit
            For Each sKey As String In HTSplit.Keys
                ' Replace changes every occurrence of the letter, and IndexOf only skips it when
                ' the letter is absent.
                If sString.IndexOf(sKey) >= 0 Then
                    sString = sString.Replace(sKey, HTSplit(sKey))
                End If
            Next
        End If
        Return sString
    End Function

End Class
