''' <summary>
''' Declares the Win32 INI profile functions from KERNEL32 and holds a shared INI file path for
''' callers to pass as lpFileName.
''' </summary>
Module ModuleIni

    ' 以下の宣言は DLL に対して呼び出しを行う Windows API をサポートします。

    Public Declare Auto Function GetPrivateProfileString Lib "KERNEL32.DLL" (ByVal lpAppName As String, _
        ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, _
        ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Without Auto this declaration marshals strings as ANSI, unlike the two Auto declarations.
    ''' </summary>
    Public Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" (ByVal lpAppName As String, _
                     ByVal lpKeyName As String, ByVal lpString As String, _
                     ByVal lpFileName As String) As Integer

    '機能：iniファイルから読み込みを行なう
    'パラメータ：lpAppName ： セクション名
    '　　　　　　lpKeyName　：　キー名
    '　　　　　　nDefault :　キー名に対応するデータが存在しない場合の戻り値
    '　　　　    lpFileName : iniファイルパス
    '戻値　　　：　キー名に対応するデータ　データが無い場合、nDefaultの値
    Public Declare Auto Function GetPrivateProfileInt Lib "KERNEL32.DLL" ( _
    ByVal lpAppName As String, _
    ByVal lpKeyName As String, _
    ByVal nDefault As Integer, _
    ByVal lpFileName As String _
    ) As Integer

    ''' <summary>
    ''' Starts as Nothing, so it must be assigned before use as a file path.
    ''' </summary>
    Friend iniFile As String = Nothing

End Module
