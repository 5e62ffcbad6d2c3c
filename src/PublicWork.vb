''' <summary>
''' State shared by the window and every ICCCard: the reader watched for a pull and reinsert, the
''' one PC/SC context and card handle, and the last status words.
''' </summary>
Module PublicWork
    Public pCardReaderName As String = ""
    Public pflgPlugOut As String = "N"
    Public pflgReInsert As String = "N"
    Public pflgPlugOutAndReInsert As String = "NO"
    Public pflgProc As String = "N"
    Public pPlugAndInsertCnt As Integer = 30
    Public context_handle As Integer
    Public card_handle As Integer
    Public psSW1 As String = ""
    Public psSW2 As String = ""
    Public psSW12 As String = ""
End Module
