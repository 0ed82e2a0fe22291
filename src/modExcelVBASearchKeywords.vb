''' <summary>
''' Holds Friend string constants that other code in the assembly reads for naming, on-screen
''' guidance and finding the documentation file.
''' </summary>
Module modExcelVBASearchKeywords
    '本アプリを示すグローバル定数.
    Friend Const g_cnsProgID = "ExcelVBASearchKeywords"
    Friend Const g_cnsProgTitle = "ExcelVBAキーワード使用一覧"
    Friend Const g_cnsGuide = "タイトル、ルートフォルダ、キーワード等を指定して「処理開始」をクリックして下さい。"
    Friend Const g_cnsDocumentFile = "ExcelVBAキーワード使用一覧.txt"
End Module
