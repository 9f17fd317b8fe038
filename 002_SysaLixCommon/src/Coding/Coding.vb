Namespace Coding

    ''' <summary>
    ''' Members are numbered from 1, so an Encode variable left at its default value of 0 matches no
    ''' named member.
    ''' </summary>
    Public Enum Encode
        [DEFAULT] = 1
        ANSI = 2
        BIGENDIANUNICODE = 3
        UNICODE = 4
        UTF7 = 5
        UTF8 = 6
    End Enum

    ''' <summary>
    ''' Each member's value is a Windows code page identifier, for example CYRILLIC_WINDOWS is 1251.
    ''' Only DEFAULT is 0.
    ''' </summary>
    Public Enum CodePage
        [DEFAULT] = 0
        WESTERN_EUROPEAN_WINDOWS = 1252
        CENTRAL_EUROPEAN_WINDOWS = 1250
        CENTRAL_EUROPEAN_DOS = 852
        CENTRAL_EUROPEAN_ISO = 28592
        BALTIC_WINDOWS = 1257
        CYRILLIC_WINDOWS = 1251
        CYRILLIC_KOI8_R = 20866
        CYRILLIC_DOS = 866
        GREEK_WINDOWS = 1253
        TURKISH_WINDOWS = 1254
        HEBREW = 1255
        ARABIC = 1256
        JAPANESE_SHIFT_JIS = 932
        CHINESE_TRADITIONAL_BIG5 = 950
        CHINESE_SIMPLIFIED_GB2312 = 936
        KOREAN = 949
        KOREAN_ISO = 50225
        THAI = 874
        VIETNAMESE = 1258
    End Enum

    ''' <summary>
    ''' The values run from 1 to 4, so a member's numeric value equals its quarter number.
    ''' </summary>
    Public Enum Quarters
        First = 1
        Second = 2
        Third = 3
        Fourth = 4
    End Enum


End Namespace
