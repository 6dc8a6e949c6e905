''' <summary>
''' Lays out five labelled text boxes, a Verify box and Read and Write buttons, and runs each
''' button's job on a background thread. Serial number, address and data are parsed as hex on the UI
''' thread, so bad input throws before any job starts. fInfoForm shows a waiting message until
''' JobDone posts the job's Boolean back to it. OpenMemory is Shared, so the tests open connections
''' through it too.
''' </summary>
Friend Class frmMain
    Inherits Form

    Dim txtParameter, txtGuid, txtSerialNumber, txtAddress, txtData As TextBox
    Dim chkVerify As New CheckBox With {.Text = "Verify", .Location = New Point(110, 135)}
    Dim WithEvents btnRead As New Button With {.Text = "Read", .Location = New Point(10, 165)}
    Dim WithEvents btnWrite As New Button With {.Text = "Write", .Location = New Point(110, 165)}

    Sub New()
        Me.Text = "MelraTra"
        Me.txtParameter = Me.AddBox("Parameter", 0)
        Me.txtGuid = Me.AddBox("GUID", 1)
        Me.txtSerialNumber = Me.AddBox("Serial number", 2)
        Me.txtAddress = Me.AddBox("Address", 3)
        Me.txtData = Me.AddBox("Data", 4)
        Call Me.Controls.AddRange({Me.chkVerify, Me.btnRead, Me.btnWrite})
    End Sub

    Private Function AddBox(ByVal sLabel As String, ByVal uRow As Int32) As TextBox
        ' Rows are 25 pixels apart, so row 3 puts the box at y 85 and its label at 88, 3 pixels
        ' lower to line the text up with the box.
        Dim txtBox As New TextBox With {.Location = New Point(110, 10 + uRow * 25), .Width = 170}
        Call Me.Controls.AddRange({New Label With {.Text = sLabel, .Location = New Point(10, 13 + uRow * 25)}, txtBox})
        Return txtBox
    End Function

    Private Sub btnRead_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRead.Click
        Dim ReadSerialNumberObj As New ReadSerialNumberClass(SoapHexBinary.Parse(Me.txtSerialNumber.Text).Value, Me.txtParameter.Text, Me.txtGuid.Text, AddressOf Me.JobDone)
        Call Me.StartJob(AddressOf ReadSerialNumberObj.Read)
    End Sub

    Private Sub btnWrite_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnWrite.Click
        ' The address is hex, so "1A" gives 26, and the connection is opened here on the UI
        ' thread.
        Dim UserMemoryAccessObj As New UserMemoryAccessClass(OpenMemory(Me.txtParameter.Text, Me.txtGuid.Text), Convert.ToInt32(Me.txtAddress.Text, 16), SoapHexBinary.Parse(Me.txtData.Text).Value, Me.chkVerify.Checked, AddressOf Me.JobDone)
        Call Me.StartJob(AddressOf UserMemoryAccessObj.Write)
    End Sub

    Friend Shared Function OpenMemory(ByVal sParameter As String, ByVal sGuid As String) As UserMemoryAccess
        Dim ConnectionObj As ConnectionObject = New ClassCreator().CreateInstanceLic("Falcon.ConnectionObject.1", tagCLSCTX.CLSCTX_LOCAL_SERVER, "", "Demo")
        ConnectionObj.Mode = ConnectionMode.ConnectToBus
        ' The GUID is typed without braces and wrapped here, so "abc" becomes "{abc}".
        Call ConnectionObj.Open2("{" + sGuid + "}", sParameter)
        Return New UserMemoryAccess With {.Connection = ConnectionObj}
    End Function

    Private Sub StartJob(ByVal oJob As Threading.ThreadStart)
        fInfoForm.lblInfo.Text = "Waiting for the device..."
        Call fInfoForm.Show()
        ' A background thread does not keep the process alive once the window closes.
        Call New Threading.Thread(oJob) With {.IsBackground = True}.Start()
    End Sub

    ' Comes on the worker thread: show the result on the UI thread
    Private Sub JobDone(ByVal bResult As Boolean)
        ' BeginInvoke queues the update without blocking the worker. True means failure and shows
        ' "Error", while False shows "OK".
        Call fInfoForm.BeginInvoke(New MethodInvoker(Sub() fInfoForm.lblInfo.Text = If(bResult, "Error", "OK")))
    End Sub
End Class
