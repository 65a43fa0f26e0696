' Runs from the system tray and, on a timer, pulls customer orders from a web order service into
' the local SQL Server order tables. On load it checks for server settings, connects, builds three
' service URLs from a configured base address and the branch code, and starts a timer whose ticks
' run DownloadOrder on a BackgroundWorker. DownloadOrder gets the order list, downloads each
' order, checks its customer and item codes against the acm and item tables, writes porder and
' PorderCount rows in one transaction, and posts a status update back to the service. The two
' request helpers share mStrResponse and mStatusCode with CheckStatusErr, so CheckStatusErr must
' run right after the request it judges. Failures go to text files under ErrLog, and Switch and
' ProgramStop set the red and green labels that DownloadOrder checks before it runs.
Imports System.Data.SqlClient
Imports System.Net
Imports System.IO
Imports Newtonsoft.Json.Linq
Public Class FrmSync
    ''' <summary>
    ''' Timer period in milliseconds. Load sets it from gInterval in minutes, so 5 minutes gives
    ''' 300000, and DownloadOrder applies it to TimerAPI at the start of each pass.
    ''' </summary>
    Dim mInterval As Integer
    Dim mStrsql As String
    Dim dr As SqlDataReader
    ''' <summary>
    ''' mStrResponse holds the last HTTP response body. Both request helpers write it, DownloadOrder
    ''' parses and logs it, and DownloadOrder's Finally block clears it after each pass.
    ''' </summary>
    Dim mJsonStr, mStrResponse As String
    ''' <summary>
    ''' Status code of the most recent request. methodRequestGet and methodRequest write it, and
    ''' CheckStatusErr reads it.
    ''' </summary>
    Dim mStatusCode As Integer
    Dim mResError As Boolean
    ''' <summary>
    ''' ProgramStop sets this so that RunWorkerCompleted leaves the timer off. It is cleared at the
    ''' end of every completed run.
    ''' </summary>
    Dim mError As Boolean
    ''' <summary>
    ''' Base service URL with the fixed idx value and the branch code. The three URLs below add only
    ''' a type (orderList, orderDownload or orderDownloadUpdate) and the same format parameters.
    ''' </summary>
    Private murl As String
    Private mUrlDownloadOrderList As String
    Private mUrlDownloadOrder As String
    Private mUrlCheckOrderStatus As String

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnMinimize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMinimize.Click
        Me.WindowState = FormWindowState.Minimized
    End Sub

    Private Sub NotifyIconAPI_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIconAPI.MouseDoubleClick
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Me.BringToFront()
    End Sub

    Private Sub NotifyIconAPI_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIconAPI.DoubleClick
        Me.Show()
        Me.BringToFront()
    End Sub

    ''' <summary>
    ''' Opens a read stream on the configured InternetCheckUrl. Any exception, including one from a
    ''' missing setting, makes the result False.
    ''' </summary>
    Function CheckForInternetConnection() As Boolean
        Try
            Using client = New WebClient()
                Using stream = client.OpenRead(ConfigurationManager.AppSettings("InternetCheckUrl"))
                    Return True
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The first activation minimizes the form, and Resize then hides it to the tray. Later
    ''' activations leave the window shown.
    ''' </summary>
    Private Sub FrmSync_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        RemoveHandler Me.Activated, AddressOf FrmSync_Activated
        Me.WindowState = FormWindowState.Minimized
        FrmSync_Resize(sender, e)
    End Sub

    ''' <summary>
    ''' CancelAsync only requests cancellation, so a pass already inside DownloadOrder keeps going
    ''' until it returns.
    ''' </summary>
    Private Sub FrmSync_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        If (db.State = ConnectionState.Open) Then db.Close()
        BackgroundWorker1.CancelAsync()
        BackgroundWorker1.Dispose()
        Me.Close()
    End Sub

    Private Sub FrmSync_FormClosing(sender As Object, e As Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' This kills this process, so closing ends the whole program.
            Process.GetCurrentProcess.Kill()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Accepts a server certificate only when the TLS policy check reports no errors.
    ''' </summary>
    Public Shared Function ValidateRemoteCertificate(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
    Private Sub FrmSync_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The callback set through ServicePointManager applies to every HttpWebRequest and
        ' WebClient call this process makes.
        ServicePointManager.ServerCertificateValidationCallback = New Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateRemoteCertificate)
        ' The tray menu has one Close item wired to btnClose_Click, so closing from the tray goes
        ' the same way as the form button, and FormClosing then ends the process.
        Dim contextMenu = New ContextMenu()
        Dim mnuClose = New MenuItem("Close")
        AddHandler mnuClose.Click, AddressOf btnClose_Click
        contextMenu.MenuItems.Add(mnuClose)
        NotifyIconAPI.ContextMenu = contextMenu
        Try
            ' A second copy is detected by counting processes with this process's name. When there
            ' is more than one, the form closes and FormClosing kills this copy.
            gAppName = Process.GetCurrentProcess.ProcessName
            Me.Text = gAppName
            Dim ps = Process.GetProcessesByName(gAppName)
            If ps.Length > 1 Then Me.Close() 'Process is running
        Catch ex As Exception

        End Try

        ' ServerDetail.txt must exist before Connect runs. The ServerDetails dialog keeps
        ' reopening until the file is there, so cancelling the dialog just shows it again.
        If (Not (System.IO.File.Exists(Application.StartupPath & "\ServerDetail.txt"))) Then
Open_Again:
            ServerDetails.ShowDialog()
        End If
        If (Not (System.IO.File.Exists(Application.StartupPath & "\ServerDetail.txt"))) Then
            GoTo Open_Again
        End If

        ' gInterval is in minutes, so a value of 10 gives a 600000 ms period. A failed connection
        ' exits the application.
        If Connect() Then
            mInterval = gInterval * 60000
        Else
            MessageBox.Show("Failed Database Connectivity!!", "DorreTra")
            Application.Exit()
        End If
        ' An empty branch code closes the form, because every service URL below carries it as
        ' c2code.
        If gBranchCode = "" Then
            btnClose_Click(Nothing, Nothing)
            Me.Close()
        End If
        ' Without connectivity at startup, the message goes to ErrLog\Errlog_Order.txt and the
        ' form closes.
        If Not CheckForInternetConnection() Then
            CreateTextFile("Errlog_Order.txt", "No Internet Connectivity !!!")
            Me.Close()
        End If

        murl = ConfigurationManager.AppSettings("OrderServiceUrl") & "?idx=100&c2code=" & gBranchCode
        mUrlDownloadOrderList = murl & "&type=orderList&provider=ES&res_format=1"
        mUrlDownloadOrder = murl & "&type=orderDownload&provider=ES&res_format=1"
        mUrlCheckOrderStatus = murl & "&type=orderDownloadUpdate&provider=ES&res_format=1"

        ' Switch(True) shows the green label, and DownloadOrder will not run while the red one is
        ' visible. The first tick comes after 5 seconds, and after that DownloadOrder sets the
        ' interval to mInterval.
        Switch(True)
        ShowNotify("Connection Established for Order Import ! ")
        TimerAPI.Interval = 5000
        TimerAPI.Start()
        ' DownloadOrder runs on the worker thread but reads lblRed.Visible and sets
        ' TimerAPI.Interval directly. With this check on, such cross-thread access can raise
        ' InvalidOperationException.
        Control.CheckForIllegalCrossThreadCalls = False
    End Sub

    ''' <summary>
    ''' Minimizing hides the window behind a tray balloon, and the tray icon's double-click handlers
    ''' bring it back. Restoring the window hides the tray icon.
    ''' </summary>
    Private Sub FrmSync_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If (Me.WindowState = FormWindowState.Minimized) Then
            ShowNotify(gAppName & " DaldaVio Minimized.")
            Me.Hide()
        Else
            NotifyIconAPI.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Shows the tray icon and a balloon with Msg for a requested 25 seconds. The operating system
    ''' may shorten that time.
    ''' </summary>
    Sub ShowNotify(ByVal Msg As String)
        NotifyIconAPI.Visible = True
        NotifyIconAPI.BalloonTipTitle = gAppName & " DaldaVio"
        NotifyIconAPI.Text = gAppName
        NotifyIconAPI.BalloonTipText = Msg
        NotifyIconAPI.ShowBalloonTip(25000)
    End Sub

    ''' <summary>
    ''' A tick is skipped while a pass is still running, so passes never overlap. DoWork disables
    ''' the timer and RunWorkerCompleted turns it back on.
    ''' </summary>
    Private Sub TimerAPI_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerAPI.Tick
        If (BackgroundWorker1.IsBusy <> True) Then  'Call your Asynchronous Web Service
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub
    ''' <summary>
    ''' Does one sync pass on the worker thread. For each listed order it downloads the details and
    ''' builds a multi-row VALUES list for porder. It then inserts those rows and a PorderCount
    ''' header under a new order number in one transaction, and posts an orderDownloadUpdate. A
    ''' failed list or download request ends the whole pass, while a failed status update is only
    ''' logged.
    ''' </summary>
    Private Sub DownloadOrder()
        Dim mBrandName As String = "DaldaVio"
        Dim mOrderno As String = ""
        Dim mOdt, mDayendDate As Date
        Dim mQty As Double = 0
        Dim mCustid As String = ""
        Dim mPORDER As String = ""
        Dim lmaxNo As Integer = 0
        Dim mTrn As SqlTransaction
        Dim mOrderDownload As String
        Dim minsert As Boolean
        Dim mAcno As Long = 0
        Dim Drd As SqlDataReader
        Dim drOrder As SqlDataReader
        Dim mJsonObjectDownload As JObject
        Dim mJsonObjectDownloadOrder As JObject
        Dim jaryOrders As JArray
        Dim mItemCode As String
        Dim mValidOrder As JArray
        Dim lRecCount As Long = 0
        Dim jaryValidItems As JArray
        Dim v As Integer
        Dim i As Integer
        Dim z As Integer
        Dim validItem As Long
        Dim ex As Exception

        ' The red label, shown by ProgramStop, means the program is stopped, so the timer halts
        ' and the pass is skipped.
        If lblRed.Visible = True Then
            TimerAPI.Stop()
            Exit Sub
        End If
        Application.DoEvents()
        ' From here on, ticks use the configured period instead of the 5-second startup delay.
        TimerAPI.Interval = mInterval
        If Not CheckForInternetConnection() Then
            CreateTextFile("Errlog_Order.txt", "No Internet Connectivity !!!")
            Exit Sub
        End If
        Try
            ' Reads the day after the last day-end from info. A null Dayenddate becomes
            ' 01-01-2000, and any date before 2015 is replaced by today, so an unset day-end gives
            ' today.
            Drd = gDA.GetRecords("select isnull(DATEADD(day,1,Dayenddate),'01-01-2000') as dt from info")
            If (Drd.HasRows) Then
                Drd.Read()
                If Drd("dt") < "01-Jan-2015" Then
                    mDayendDate = Format(Now, "dd-MMM-yy")
                Else
                    mDayendDate = Drd("dt")
                End If
            End If
            Drd.Close()

            mStrResponse = methodRequestGet(mUrlDownloadOrderList)
            If CheckStatusErr() Then
                CreateTextFile("Errlog_Start" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", mStatusCode & vbCrLf & mStrResponse)
                Exit Sub
            End If

            ' The list is expected as {"response":{"result":[...]}}, and each element carries
            ' c2RefNo, orderDate and custCode.
            mJsonObjectDownload = JObject.Parse(mStrResponse)
            mJsonObjectDownload = mJsonObjectDownload.GetValue("response")
            jaryOrders = mJsonObjectDownload.GetValue("result")

            If mStrResponse IsNot Nothing And jaryOrders IsNot Nothing Then
                ' The first report passes the order count, which ProgressChanged shows as 1 when
                ' it is above 100. Each order v then reports 100 / count * v, so 4 orders give 0,
                ' 25, 50 and 75.
                BackgroundWorker1.ReportProgress(jaryOrders.Count)
                For v = 0 To jaryOrders.Count - 1
                    minsert = False

                    BackgroundWorker1.ReportProgress(100 / jaryOrders.Count * v)

                    mOrderno = jaryOrders(v).SelectToken("c2RefNo")
                    ' Formatting the order date and converting it back to Date drops its time of
                    ' day.
                    mOdt = Format(CType(jaryOrders(v).SelectToken("orderDate"), DateTime), "yyyy-MMM-dd")
                    mCustid = jaryOrders(v).SelectToken("custCode")

                    ' The download body names a single order by its c2RefNo.
                    mOrderDownload = "{""orderDownload"":  [ { ""c2RefNo"": """ & mOrderno & """} ] }"

                    mStrResponse = methodRequest(mUrlDownloadOrder, mOrderDownload, "POST")

                    If CheckStatusErr() Then
                        CreateTextFile("Errlog_Dwnld" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", mStatusCode & vbCrLf & mStrResponse)
                        Exit Sub
                    End If

                    ' The customer must be a CL account in acm whose altercode equals custCode.
                    ' The returned value is kept as mAcno and written into Acno. Zero means no
                    ' insert for this order, though the status update is still posted.
                    mAcno = gDA.GetRecordsCount("select code from acm with (nolock) where slcd = 'CL' and altercode='" & Replace(mCustid, "'", "''") & "' and (status <> '*' or substring(name,1,1) <> '~')")
                    If mAcno <> 0 Then

                        mJsonObjectDownloadOrder = JObject.Parse(mStrResponse)
                        mJsonObjectDownloadOrder = mJsonObjectDownloadOrder.GetValue("response")
                        mJsonObjectDownloadOrder = mJsonObjectDownloadOrder.GetValue("result")

                        ' Expected shape:
                        ' {"response":{"result":{"validOrders":[{"itemDetails":[...]}]}}}.
                        mValidOrder = mJsonObjectDownloadOrder.GetValue("validOrders")
                        ' Going on to the next order here skips the status report for this order.
                        If mValidOrder Is Nothing Then Continue For

                        For i = 0 To mValidOrder.Count - 1
                            mPORDER = ""
                            jaryValidItems = mValidOrder(i).SelectToken("itemDetails")
                            minsert = False

                            For z = 0 To jaryValidItems.Count - 1
                                ' An item code that contains any listed character or whitespace is
                                ' logged to ErrLog\Errlog_Invalid_Item plus the order reference,
                                ' then skipped. The order's other items still go in.
                                If System.Text.RegularExpressions.Regex.IsMatch(jaryValidItems(z).SelectToken("itemCode").ToString, "[\/:*?<>|&'\s+ ]") Then
                                    CreateTextFile("Errlog_Invalid_Item" & mOrderno & ".txt", "Invalid Item In Order" & vbCrLf & "OrdNo-" & mOrderno & vbCrLf & "Customer-" & mCustid & vbCrLf & "Item-" & jaryValidItems(z).SelectToken("itemCode").ToString & vbCrLf & mStrResponse)
                                    Continue For
                                End If
                                mItemCode = jaryValidItems(z).SelectToken("itemCode")
                                ' Only numeric codes reach the item lookup. A non-numeric code, or
                                ' one not found in item, falls through to the log below, and a
                                ' found code jumps to Valid_Item.
                                If Long.TryParse(mItemCode, validItem) = False Then
                                Else
                                    lRecCount = gDA.GetRecordsCount("select code from item with (nolock) where code =" & mItemCode)
                                    If lRecCount <> 0 Then GoTo Valid_Item
                                End If

                                CreateTextFile("Errlog_Invalid_Item" & mOrderno & ".txt", "Invalid Item In Order" & vbCrLf & "OrdNo-" & mOrderno & vbCrLf & "Customer-" & mCustid & vbCrLf & "Item-" & mItemCode & vbCrLf & mStrResponse)

                                Continue For
Valid_Item:
                                mQty = jaryValidItems(z).SelectToken("itemQty")
                                ' Each item adds one row tuple ending in a comma, with $$$$
                                ' holding the place of the order number, which is not allocated
                                ' yet. Dates use dd-MMM-yy in the invariant culture. The quantity
                                ' uses the invariant culture so a decimal comma cannot split the
                                ' tuple.
                                mPORDER = mPORDER & "($$$$,'" & Replace(mOrderno, "'", "''") & "','" & mOdt.ToString("dd-MMM-yy", Globalization.CultureInfo.InvariantCulture) & "','CL'," & mAcno & "," & mItemCode & "," & mQty.ToString(Globalization.CultureInfo.InvariantCulture) & ",'" & mBrandName & "','N','" & mOdt.ToString("dd-MMM-yy", Globalization.CultureInfo.InvariantCulture) & "','" & Format(Now(), "hh:mm tt") & "'),"
                            Next
                        Next

                        ' An existing PorderCount row with this brand and customer reference means
                        ' the order was imported already, so it is not inserted again. Its status
                        ' update is still posted.
                        mStrsql = "select * from PorderCount with(nolock) where OrdType='" & mBrandName & "' and CustOrdNo='" & Replace(mOrderno, "'", "''") & "'"
                        drOrder = gDA.GetRecords(mStrsql)
                        If drOrder.HasRows = True Then
                            drOrder.Close()
                        Else
                            drOrder.Close()

                            If Not mPORDER = "" Then

                                Try
                                    ' The worker closes db after each pass, so the connection is
                                    ' reopened here before the transaction begins.
                                    If db.State = ConnectionState.Closed Then Connect()
                                    mTrn = db.BeginTransaction

                                    ' The next order number is read and written back inside the
                                    ' transaction, so a rollback leaves maxordno unchanged. A
                                    ' maxordno of 41 gives order 42, which replaces every $$$$
                                    ' below.
                                    lmaxNo = gDA.GetRecordsCount("select isnull(maxordno,0) + 1 from control", mTrn)
                                    gDA.InsertUpdateDeleteRecord("update control set maxordno=" & lmaxNo, mTrn)

                                    mPORDER = mPORDER.Replace("$$$$", lmaxNo)

                                    ' Substring drops the trailing comma after the last tuple.
                                    mStrsql = "Insert into porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,Uid,Tag,Orderdt,mTime) values " & mPORDER.Substring(0, Len(mPORDER) - 1)

                                    gDA.InsertUpdateDeleteRecord(mStrsql, mTrn)


                                    mStrsql = "insert into PorderCount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DayEndDate,DownloadDate) values(" & lmaxNo & ",'" & mOdt.ToString("dd-MMM-yy", Globalization.CultureInfo.InvariantCulture) & "'," & mAcno & ",0,'N','" & mBrandName & "','" & Format(Now(), "hh:mm tt") & "','" & Replace(mOrderno, "'", "''") & "','" & mDayendDate.ToString("dd-MMM-yy", Globalization.CultureInfo.InvariantCulture) & "','" & Now.ToString("dd-MMM-yy", Globalization.CultureInfo.InvariantCulture) & "')"
                                    gDA.InsertUpdateDeleteRecord(mStrsql, mTrn)

                                    mTrn.Commit()
                                    minsert = True
                                Catch ex
                                    ' mTrn is declared once for the whole pass. ?. and the
                                    ' Connection test skip the rollback when no transaction was
                                    ' started or the variable still holds a finished one from an
                                    ' earlier order.
                                    If mTrn?.Connection IsNot Nothing Then
                                        CreateTextFile("Errlog_Insert" & mOrderno & ".txt", mStrsql)
                                        mTrn.Rollback()
                                    End If
                                End Try

                                mPORDER = ""
                                ' When the insert fails, the status update is skipped, so the
                                ' service is not told this order was taken.
                                If minsert = False Then GoTo Check_Status
                            End If
                        End If
                    End If

                    'Update Status
                    mOrderDownload = "{""orderDownloadUpdate"":  [ { ""c2RefNo"": """ & mOrderno & """,""custCode"": """ & mCustid & """} ] }"
                    ' The update names the order and its customer. It is posted for inserted
                    ' orders, orders already present, orders with an unknown customer and orders
                    ' with no valid items.
                    mStrResponse = methodRequest(mUrlCheckOrderStatus, mOrderDownload, "POST")
Check_Status:
                    If CheckStatusErr() Then
                        CreateTextFile("Errlog_Update" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", mStrsql & vbCrLf & mOrderDownload & vbCrLf & mStrResponse)
                    End If
                Next
            End If
        Catch Ex2 As Exception
            ' Any other error, including JSON parse failures and a request with no response, ends
            ' the pass and is logged with the last SQL, order reference and response.
            CreateTextFile("Errlog_End" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", mStrsql & vbCrLf & mOrderno & vbCrLf & mStrResponse & vbCrLf & Ex2.Message)
        Finally
            mStrResponse = ""
            mStrsql = ""
        End Try
    End Sub
    Private Function CheckItemCode()

    End Function
    ''' <summary>
    ''' Logs go to ErrLog next to the executable. WriteAllText replaces a file with the same name,
    ''' so the callers add a timestamp to hundredths of a second or the order reference to the name.
    ''' </summary>
    Private Sub CreateTextFile(ByVal lFileName As String, ByVal lErrMessage As String)
        If System.IO.Directory.Exists(My.Application.Info.DirectoryPath & "\ErrLog") = False Then
            System.IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\ErrLog")
        End If
        System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\ErrLog\" & lFileName, lErrMessage)
    End Sub

    ''' <summary>
    ''' Switches to the red state with the message, stops the timer and sets mError so a pass that
    ''' is finishing does not restart it. When called from another thread, it first re-invokes
    ''' itself on the UI thread.
    ''' </summary>
    Public Sub ProgramStop(Optional ByVal lMessage As String = "")
        mError = True
        If InvokeRequired = True Then
            Invoke(New ProgramStopDel(AddressOf ProgramStop), New Object() {lMessage})
            Exit Sub
        End If
        Me.WindowState = FormWindowState.Normal
        Switch(False, lMessage)
        TimerAPI.Stop()
        BackgroundWorker1.CancelAsync()
        BackgroundWorker1.Dispose()
        ProgressBar1.Value = 0
        ProgressBar1.Visible = False

        Me.Show()
        Me.BringToFront()
    End Sub
    ''' <summary>
    ''' Each InvokeRequired check calls Switch again on the UI thread. The red label also serves as
    ''' the stopped flag that DownloadOrder reads.
    ''' </summary>
    Protected Sub Switch(bool As Boolean, Optional ByVal lMessage As String = "")
        If lblGreen.InvokeRequired = True Then
            lblGreen.Invoke(New SwitchDelegate(AddressOf Switch), New Object() {bool, lMessage})
            Exit Sub
        End If
        If lblRed.InvokeRequired = True Then
            lblRed.Invoke(New SwitchDelegate(AddressOf Switch), New Object() {bool, lMessage})
            Exit Sub
        End If
        If lblStatus.InvokeRequired = True Then
            lblStatus.Invoke(New SwitchDelegate(AddressOf Switch), New Object() {bool, lMessage})
            Exit Sub
        End If

        If (bool = False) Then
            lblRed.Visible = True
            lblGreen.Visible = False
            lblStatus.Text = lMessage
        Else
            lblRed.Visible = False
            lblGreen.Visible = True
            lblStatus.Text = "Connected"
        End If
    End Sub
    ''' <summary>
    ''' Every status of 400 or above counts as an error, and each listed case falls in that range
    ''' too, so only 2xx and 3xx codes pass.
    ''' </summary>
    Function CheckStatusErr() As Boolean
        ' to be use for read operation to ignore duplicate entries
        Select Case mStatusCode
            Case HttpStatusCode.BadRequest ' Record already exist in database, so skip insertion
                Return True
            Case HttpStatusCode.Unauthorized
                Return True
            Case HttpStatusCode.Forbidden
                Return True
            Case HttpStatusCode.NotFound
                Return True
            Case HttpStatusCode.MethodNotAllowed
                Return True
            Case HttpStatusCode.PreconditionFailed
                Return True
            Case Is > HttpStatusCode.BadRequest
                Return True
        End Select
        Return False
    End Function
    ''' <summary>
    ''' WebClient returns a body only for a successful response. Either way, mStrResponse and
    ''' mStatusCode are left ready for CheckStatusErr and DownloadOrder.
    ''' </summary>
    Function methodRequestGet(ByVal url As String) As String
        Try
            Dim client As New WebClient()

            mStrResponse = client.DownloadString(url)
            ' The status code is recorded for both success and error responses, because
            ' CheckStatusErr reads it after every request. DownloadString succeeds only on 2xx.
            mStatusCode = HttpStatusCode.OK
        Catch ex As WebException
            ' An error response's body is returned for the error log. An error with no response,
            ' such as a refused connection, goes on to DownloadOrder, which logs its message.
            If ex.Response Is Nothing Then Throw
            mStatusCode = CType(ex.Response, HttpWebResponse).StatusCode
            Using reader = New StreamReader(ex.Response.GetResponseStream)
                mStrResponse = reader.ReadToEnd
            End Using
        End Try
        Return mStrResponse
    End Function

    Function methodRequest(ByVal url As String, ByVal reqString As String, Optional ByVal lReqMethod As String = "POST") As String
        Dim request As HttpWebRequest = System.Net.WebRequest.Create(url)
        request.Method = lReqMethod
        request.ContentType = "application/json"
        request.UserAgent = "Mozilla/5.0 (Windows NT 6.1; WOW64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/43.0.2357.134 Safari/537.36"
        request.KeepAlive = True

        ' The body is sent as UTF-8, and Content-Length is the byte count rather than the
        ' character count, so non-ASCII text is sized correctly.
        Dim PostData As Byte() = System.Text.Encoding.UTF8.GetBytes(reqString)
        request.ContentLength = PostData.Length

        ' Write the PostData array by calling the Stream.Write method.
        Using Stream = request.GetRequestStream
            Stream.Write(PostData, 0, PostData.Length)
        End Using

        If IsDBNull(request) Then

            Throw New ArgumentNullException("request")

        End If

        ' The response body goes into mStrResponse and its status into mStatusCode, the two values
        ' the caller checks next.
        Try
            Using response As WebResponse = request.GetResponse()
                mStatusCode = CType(response, HttpWebResponse).StatusCode
                ' Read the response.
                Using reader = New StreamReader(response.GetResponseStream)
                    Try
                        mStrResponse = reader.ReadToEnd
                    Catch ex As Exception

                    Finally
                        reader.Close()
                    End Try
                End Using
            End Using

        Catch WebE As WebException
            ' The error body is kept in mStrResponse so the caller can write it to the error log.
            ' An error with no response goes on to DownloadOrder, which logs its message.
            If WebE.Response Is Nothing Then Throw
            mStatusCode = CType(WebE.Response, HttpWebResponse).StatusCode
            mResError = True
            Using reader = New StreamReader(WebE.Response.GetResponseStream)
                Try
                    mStrResponse = reader.ReadToEnd
                Catch ex As Exception

                Finally
                    reader.Close()
                End Try
            End Using

        Catch ex As Exception

        End Try
        Return mStrResponse
    End Function

    ''' <summary>
    ''' A manual sync runs the same pass as a timer tick, unless a pass is already running.
    ''' </summary>
    Private Sub btnSync_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSync.Click
        If BackgroundWorker1.IsBusy <> True Then  'Call your Asynchronous Web Service
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        ' The timer is off during the pass. The shared connection is closed afterwards, so the
        ' next pass opens it again.
        TimerAPI.Enabled = False

        DownloadOrder()

        If (db.State = ConnectionState.Open) Then db.Close()
    End Sub
    ''' <summary>
    ''' Values above 100, such as the order count reported at the start of a pass, show as 1. Any
    ''' positive value makes the bar visible.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        If (e.ProgressPercentage > 0) Then
            ProgressBar1.Visible = True
        End If
        If e.ProgressPercentage > 100 Then
            ProgressBar1.Value = 1
        Else
            ProgressBar1.Value = e.ProgressPercentage
        End If
    End Sub
    ''' <summary>
    ''' The timer resumes only if ProgramStop did not run during the pass.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ProgressBar1.Visible = False
        If Not mError Then
            TimerAPI.Enabled = True
        End If
        mError = False
    End Sub
    ''' <summary>
    ''' ProgramStop and Switch use these delegates to move their calls onto the UI thread through
    ''' Invoke.
    ''' </summary>
    Public Delegate Sub ProgramStopDel(lMessage As String)
    Private Delegate Sub SwitchDelegate(bool As Boolean, lMessage As String)
End Class
