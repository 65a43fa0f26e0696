' Stands in for the web order service: an HttpListener on 127.0.0.1 that answers FrmSync's three
' calls from a JSON data file of orders per branch code, {"B001": [{"c2RefNo", "orderDate",
' "custCode", "items": [{"itemCode", "itemQty"}]}]}. It reads the file on each request and marks
' each reported order in it with "reported": true. Any other GET answers 200 (the internet check).
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json.Nodes

Public Module OrderService
    Public Sub Run(ByVal port As Integer, ByVal file As String)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Order service stand-in on 127.0.0.1:" & port & " over " & file)
        Do
            Dim context = listener.GetContext()
            Dim status = 200
            Dim answer As New JsonObject()
            Try
                Dim query = context.Request.QueryString
                Dim data = JsonNode.Parse(IO.File.ReadAllText(file))
                Dim orders = If(query("c2code") Is Nothing, Nothing, data(query("c2code"))?.AsArray())
                Dim body = JsonNode.Parse(If(context.Request.HasEntityBody, New StreamReader(context.Request.InputStream).ReadToEnd(), "{}"))
                Dim request = If(body(If(query("type"), ""))?(0), New JsonObject())
                Dim order = orders?.FirstOrDefault(Function(o) o("c2RefNo").ToString() = request("c2RefNo")?.ToString())
                Select Case query("type")
                    Case "orderList"
                        Dim list As New JsonArray()
                        For Each pending In If(orders, New JsonArray()).Where(Function(o) o("reported") Is Nothing)
                            list.Add(New JsonObject From {{"c2RefNo", pending("c2RefNo").DeepClone()}, {"orderDate", pending("orderDate").DeepClone()}, {"custCode", pending("custCode").DeepClone()}})
                        Next
                        answer("result") = list
                    Case "orderDownload"
                        If order?("items") Is Nothing OrElse order("items").AsArray().Count = 0 Then
                            status = 404
                            answer("error") = "Order " & request("c2RefNo")?.ToString() & " has no items here"
                        Else
                            answer("result") = New JsonObject From {{"validOrders", New JsonArray(New JsonObject From {{"itemDetails", order("items").DeepClone()}})}}
                        End If
                    Case "orderDownloadUpdate"
                        If order Is Nothing Then
                            status = 404
                            answer("error") = "Order " & request("c2RefNo")?.ToString() & " is unknown"
                        Else
                            order("reported") = True
                            IO.File.WriteAllText(file, data.ToJsonString())
                            answer("result") = "updated"
                        End If
                    Case Else
                        If context.Request.HttpMethod <> "GET" Then status = 404
                End Select
            Catch ex As Exception
                status = 500
                answer("error") = ex.Message
            End Try
            Dim bytes = Encoding.UTF8.GetBytes(New JsonObject From {{"response", answer}}.ToJsonString())
            context.Response.StatusCode = status
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes)
            context.Response.Close()
        Loop
    End Sub
End Module
