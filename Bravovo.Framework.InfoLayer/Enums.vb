''' <summary>
''' Defines numeric log event codes and four-letter string constants identifying object types.
''' </summary>
Public Enum LOGEVENTS
    DEBUG = 1
    COMPILE_COOKIE = 1000
    LICENSE = 2000
    FILEHANDLER = 2001
    RECORDDATA = 3000
End Enum

Public Structure OBJ_TYPES
    Public Const TABLE As String = "TABL"
    Public Const PAGE As String = "PAGE"
    Public Const CODEMODULE As String = "CODE"
End Structure
