' Fetches dataset contents from the Quandl v1 datasets API as raw text. The constructor or
' SetAuthToken stores a token, and GetRawData adds it as auth_token whenever it is non-empty.
' GetRawData turns each settings pair into a query parameter and downloads the response body into
' a GenericResponse. A failed download is recorded in that response's Errors list instead of being
' thrown. The format and collapse enums supply the file extension and the collapse values that
' callers put in settings.
Imports System.Linq.Expressions
Imports System.Net
Imports garleDor.Response
Imports System.Text

Namespace EIA
Public NotInheritable Class Quandl
    Const base_url As String = "https://www.quandl.com/api/v1/"
    ''' <summary>
    ''' Nothing or empty sends requests without an auth_token parameter. It is read again on every
    ''' GetRawData call, so a SetAuthToken call affects later requests only.
    ''' </summary>
    Dim authToken As String


    Sub New(Optional authenticationToken As String = "")
        Me.authToken = authenticationToken
    End Sub

    Sub SetAuthToken(token As String)
        Me.authToken = token
    End Sub

    ''' <summary>
    ''' GetRawData uses the member name as the file extension, so csv requests datasets/{code}.csv.
    ''' </summary>
    Enum EnumQuandlDataFormats
        csv = 0
        plain = 1
        json = 2
        xml = 3
    End Enum

    ''' <summary>
    ''' Callers send the member name, not the number, as the collapse value.
    ''' QuandlOnDemandInput.GetCollaspeCode never returns none or quarterly.
    ''' </summary>
    Enum EnumQuandlcollapseCodes
        none = 0
        daily = 1
        weekly = 7
        monthly = 31
        quarterly = 90
        annual = 365
    End Enum

    ''' <summary>
    ''' Returns a response whose Data holds the downloaded body. On any exception, Data is left
    ''' unset and the exception message goes into Errors.
    ''' </summary>
    Public Function GetRawData(dataset As String,
                               settings As Generic.IDictionary(Of String, String),
                               format As EnumQuandlDataFormats) As GenericResponse(Of String)

        Dim url As String = ""
        Dim DataResponse As New GenericResponse(Of String)
        Dim querydata As New Text.StringBuilder(settings.Count)

        ' The path always ends in ?, so each setting is appended with a leading &. For example,
        ' dataset DB/SET as csv with token tok and limit=365 gives
        ' datasets/DB/SET.csv?auth_token=tok&limit=365.
        If String.IsNullOrEmpty(Me.authToken) Then
            url = base_url + String.Format("datasets/{0}.{1}?", dataset, format.ToString)
        Else
            url = base_url + String.Format("datasets/{0}.{1}?auth_token={2}", dataset, format.ToString, Me.authToken)
        End If
        ' Keys and values are inserted verbatim, in the dictionary's enumeration order.
        For Each item In settings
            querydata.Append(String.Format("&{0}={1}", item.Key, item.Value))
        Next
        url = url + querydata.ToString
        Dim wc As New WebClient
        Try
            DataResponse.Data = wc.DownloadString(url)
        Catch ex As Exception
            DataResponse.Errors.Add(Me.GetError(ex))
        End Try
        Return DataResponse
    End Function

    Public Function GetData(Of T)(dataset As String,
                               settings As Generic.IDictionary(Of String, String),
                               format As EnumQuandlDataFormats) As Generic.IList(Of T)

        Dim lst As New List(Of T)
        Me.GetRawData(dataset, settings, format)
        Return lst
    End Function


    ' lambda factory function for late binding call to constructor
    Private Shared Function CreateFactory(Of T)() As Func(Of Object(), T)
        Dim ctor = GetType(T).GetConstructors _
            .First()
        Dim args = ctor.GetParameters()
        Dim p = [Expression].Parameter(GetType(Object()), "args")
        Dim _args(args.Length - 1) As Expression
        For i As Integer = 0 To args.Length - 1
            Dim index = [Expression].Constant(i)
            Dim accessor = [Expression].ArrayIndex(p, index)
            Dim convert = [Expression].Convert(accessor, args(i).ParameterType)
            _args(i) = convert
        Next
        Dim _new As Expression = [Expression].[New](ctor, _args)
        Dim l = [Expression].Lambda(GetType(Func(Of Object(), T)), _new, p)
        Dim factory = l.Compile()
        Return factory
    End Function
    ''' <summary>
    ''' Only the exception's message is kept; its type and stack trace are dropped.
    ''' </summary>
    Private Function GetError(Ex As Exception) As String
        Return Ex.Message
    End Function


    Enum EnumQuandlErrorCodes
        QELx01 = 429
        QELx02 = 429
        QELx03 = 429
        QELx04 = 429
        QELx05 = 429
        QELx06 = 422
        QELx07 = 414
        QELx08 = 413
        QEAx01 = 400
        QEAx02 = 422
        QEAx03 = 403
        QEPx01 = 401
        QEPx02 = 403
        QEPx03 = 403
        QEPx04 = 403
        QEPx05 = 403
        QEPx06 = 403
        QESx01 = 400
        QESx02 = 422
        QESx03 = 422
        QESx04 = 422
        QESx05 = 406
        QESx06 = 400
        QESx07 = 422
        QESx08 = 422
        QESx09 = 400
        QECx01 = 400
        QECx02 = 404
        QECx03 = 404
        QECx04 = 404
        QECx05 = 422
        QECx06 = 404
        QEMx01 = 500
        QEXx01 = 503
        QEXx02 = 502
        QEXx03 = 500

    End Enum
End Class
End Namespace
