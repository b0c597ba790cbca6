' Maps each key of an 88-key range, given as pitch 21 to 108, to XNA Rectangles and a horizontal
' offset. Five parallel arrays hold one entry per key in ascending pitch order. GetKeyValue turns
' a pitch into an index by subtracting 21. The three rectangle getters share x, width and height
' and differ only in the fixed Y of their band: 6, 80 or 154, each 74 apart. No state changes
' after the arrays are initialised.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class KeyImageLoader

    ''' <summary>
    ''' Holds 88 x positions. Every 9-wide entry uses column 196, and the 15-wide entries repeat a
    ''' 12-entry cycle, so pitch 60 (index 39) gets 44 and pitch 108 (index 87) gets 177.
    ''' </summary>
    Public Shared KeyLeftDictionary() As Integer = New Integer() { _
        6, 196, 25, 44, 196, 63, 196, 82, 101, 196, 120, 196, 139, 196, 158, _
        44, 196, 63, 196, 82, 101, 196, 120, 196, 139, 196, 158, _
        44, 196, 63, 196, 82, 101, 196, 120, 196, 139, 196, 158, _
        44, 196, 63, 196, 82, 101, 196, 120, 196, 139, 196, 158, _
        44, 196, 63, 196, 82, 101, 196, 120, 196, 139, 196, 158, _
        44, 196, 63, 196, 82, 101, 196, 120, 196, 139, 196, 158, _
        44, 196, 63, 196, 82, 101, 196, 120, 196, 139, 196, 158, 177 _
        }

    Public Shared KeyWidthDictionary() As Integer = New Integer() { _
        15, 9, 15, 15, 9, 15, 9, 15, 15, 9, 15, 9, 15, 9, 15, _
        15, 9, 15, 9, 15, 15, 9, 15, 9, 15, 9, 15, _
        15, 9, 15, 9, 15, 15, 9, 15, 9, 15, 9, 15, _
        15, 9, 15, 9, 15, 15, 9, 15, 9, 15, 9, 15, _
        15, 9, 15, 9, 15, 15, 9, 15, 9, 15, 9, 15, _
        15, 9, 15, 9, 15, 15, 9, 15, 9, 15, 9, 15, _
        15, 9, 15, 9, 15, 15, 9, 15, 9, 15, 9, 15, 15 _
        }

    ''' <summary>
    ''' Each entry is 38 tall where the width is 9, and 61 tall where the width is 15.
    ''' </summary>
    Public Shared KeyHeightDictionary() As Integer = New Integer() { _
        61, 38, 61, 61, 38, 61, 38, 61, 61, 38, 61, 38, 61, 38, 61, _
        61, 38, 61, 38, 61, 61, 38, 61, 38, 61, 38, 61, _
        61, 38, 61, 38, 61, 61, 38, 61, 38, 61, 38, 61, _
        61, 38, 61, 38, 61, 61, 38, 61, 38, 61, 38, 61, _
        61, 38, 61, 38, 61, 61, 38, 61, 38, 61, 38, 61, _
        61, 38, 61, 38, 61, 61, 38, 61, 38, 61, 38, 61, _
        61, 38, 61, 38, 61, 61, 38, 61, 38, 61, 38, 61, 61 _
        }

    ''' <summary>
    ''' The 15-wide entries step by 14 (0, 14, 28, …), and each 9-wide entry falls between two of
    ''' them, for example 10 at index 1. Twelve consecutive entries advance 98, so pitch 60 maps to
    ''' 322 and the last entry is 714.
    ''' </summary>
    Public Shared KeyXOffsetDictionary() As Integer = New Integer() { _
        0, 10, 14, 28, 37, 42, 53, 56, 70, 78, 84, 94, 98, 110, 112, _
        126, 135, 140, 151, 154, 168, 176, 182, 192, 196, 208, 210, _
        224, 233, 238, 249, 252, 266, 274, 280, 290, 294, 306, 308, _
        322, 331, 336, 347, 350, 364, 372, 378, 388, 392, 404, 406, _
        420, 429, 434, 445, 448, 462, 470, 476, 486, 490, 502, 504, _
        518, 527, 532, 543, 546, 560, 568, 574, 584, 588, 600, 602, _
        616, 625, 630, 641, 644, 658, 666, 672, 682, 686, 698, 700, _
        714 _
        }

    ''' <summary>
    ''' Has one flag per key in the same pitch minus 21 order, and each True entry lines up with a
    ''' 9-wide, 38-tall entry in the width and height tables.
    ''' </summary>
    Public Shared IsBlackNoteDictionary() As Boolean = New Boolean() { _
                                    False, True, False, False, True, False, True, False, False, True, _
                                    False, True, False, True, False, False, True, False, True, False, _
                                    False, True, False, True, False, True, False, False, True, False, _
                                    True, False, False, True, False, True, False, True, False, False, _
                                    True, False, True, False, False, True, False, True, False, True, _
                                    False, False, True, False, True, False, False, True, False, True, _
                                    False, True, False, False, True, False, True, False, False, True, _
                                    False, True, False, True, False, False, True, False, True, False, _
                                    False, True, False, True, False, True, False, False}

    ''' <summary>
    ''' Index is pitch minus 21. A pitch outside the array, such as 20 or 109 for these 88-entry
    ''' arrays, returns Nothing, which is 0 for Integer, so the callers get a zero-sized rectangle
    ''' at x 0, or an offset of 0.
    ''' </summary>
    Private Shared Function GetKeyValue(A() As Integer, ByVal Pitch As Integer) As Integer
        If Pitch < 21 Or Pitch >= A.Length + 21 Then Return Nothing Else Return A(Pitch - 21)
    End Function

    ''' <summary>
    ''' Takes the band at Y 6. For example, pitch 60 gives Rectangle(44, 6, 15, 61).
    ''' </summary>
    Public Shared Function GetKeyUp(ByVal Pitch As Integer) As Rectangle
        Return New Rectangle(GetKeyValue(KeyLeftDictionary, Pitch), 6, GetKeyValue(KeyWidthDictionary, Pitch), GetKeyValue(KeyHeightDictionary, Pitch))
    End Function

    ''' <summary>
    ''' Same x, width and height as GetKeyUp, but from the band at Y 154.
    ''' </summary>
    Public Shared Function GetKeyDown(ByVal Pitch As Integer) As Rectangle
        Return New Rectangle(GetKeyValue(KeyLeftDictionary, Pitch), 154, GetKeyValue(KeyWidthDictionary, Pitch), GetKeyValue(KeyHeightDictionary, Pitch))
    End Function

    ''' <summary>
    ''' Takes the middle band at Y 80, between the up and down bands.
    ''' </summary>
    Public Shared Function GetKeyHighLight(ByVal Pitch As Integer) As Rectangle
        Return New Rectangle(GetKeyValue(KeyLeftDictionary, Pitch), 80, GetKeyValue(KeyWidthDictionary, Pitch), GetKeyValue(KeyHeightDictionary, Pitch))
    End Function

    Public Shared Function GetKeyXOffset(ByVal Pitch As Integer) As Integer
        Return GetKeyValue(KeyXOffsetDictionary, Pitch)
    End Function


End Class
