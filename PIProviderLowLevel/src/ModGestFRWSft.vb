''' <summary>
''' Shares one assembly-wide array, FILESFRW, of StructFileFRW records, each holding string fields
''' and the string array ARTICOLO; nothing here allocates either array, so both start as Nothing.
''' </summary>
Friend Module ModGestFRWSft

    Public FILESFRW() As StructFileFRW

    Public Structure StructFileFRW
        Public NomeFile As String
        Public NOME As String
        Public ARTICOLO() As String
        Public FW_VER As String
        Public FUNZIONI As String
        Public BUG_FIX As String
        Public NOTE As String
        Public EXT As String
        Public TIPO As String
    End Structure

End Module
