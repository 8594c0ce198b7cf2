' Wraps niconico HTTP access in two calls sharing a CookieContainer: Login posts the credentials
' and returns the cookies the server set, and Read fetches a URL with them and returns the body.
' Login does not check acceptance; callers test a later Read result.
Imports System.Net
Imports System.IO
Imports System.Text

Namespace NicoVideoAPI
Public Module NicoVideoAPI
    ''' <summary>
    ''' A Nothing argument becomes an empty string, and EscapeDataString percent-encodes the values
    ''' so the body is plain ASCII.
    ''' </summary>
    Public Function Login(Mail As String, Password As String) As CookieContainer
        'HTTPリクエストボディ生成
        Dim requestBody As String = "mail=" & Uri.EscapeDataString(If(Mail, "")) & "&password=" & Uri.EscapeDataString(If(Password, ""))
        'バイト列にエンコード
        Dim requestBodyBytes As Byte() = Encoding.ASCII.GetBytes(requestBody)
        'HTTPリクエスト生成
        Dim loginRequest As HttpWebRequest = HttpWebRequest.CreateHttp("https://secure.nicovideo.jp/secure/login?site=niconico")
        'CookieContainerインスタンス生成
        loginRequest.CookieContainer = New CookieContainer()
        'HTTPメソッド指定
        loginRequest.Method = "POST"
        'コンテントタイプ指定
        loginRequest.ContentType = "application/x-www-form-urlencoded"
        'HTTPリクエストボディサイズ指定
        loginRequest.ContentLength = requestBodyBytes.Length
        'HTTPリクエストボディ書き込み
        Using stream As Stream = loginRequest.GetRequestStream
            stream.Write(requestBodyBytes, 0, requestBodyBytes.Length)
        End Using
        'HTTPリクエスト送信及びHTTPレスポンス取得
        Using loginResponse As HttpWebResponse = loginRequest.GetResponse
            '現在のHTTPセッション格納しているCookieを取得する
            Return loginRequest.CookieContainer
        End Using
    End Function
    ''' <summary>
    ''' cc is never reassigned, and cookies from the response are added to it; the body is decoded
    ''' as UTF-8 unless a byte order mark says otherwise.
    ''' </summary>
    Public Function Read(ByRef cc As CookieContainer, URL As String) As String
        'GETリクエスト生成
        Dim hwr As HttpWebRequest = HttpWebRequest.CreateHttp(URL)
        'クッキーコンテナをセット
        hwr.CookieContainer = cc
        'GETリクエスト送信(クッキーコンテナ内のクッキーはレスポンスからの追加があれば勝手に上書きされる)
        Using hwrs As HttpWebResponse = hwr.GetResponse
            '取得したコンテントをテキストとして取得
            Using sr As StreamReader = New StreamReader(hwrs.GetResponseStream)
                Read = sr.ReadToEnd
                Exit Function
            End Using
        End Using
    End Function
End Module
End Namespace
