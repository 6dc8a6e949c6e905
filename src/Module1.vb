' Runs device operations over a Falcon connection and reports the outcome through a ThreadCallback
' delegate. Each worker class stores its inputs in its constructor, so its parameterless Write or
' Read method can be started later. Read keeps reconnecting to the bus until a device answers its
' serial number, then signals completion. Module1 creates both forms and runs the main form's
' message loop.
Imports EIBA.Interop.Falcon

''' <summary>
''' The argument is an error flag: False means success and True means failure.
''' </summary>
Friend Delegate Sub ThreadCallback(ByVal bResult As Boolean)

Friend Class UserMemoryAccessClass
    Dim UserMemoryAccess As UserMemoryAccess
    Dim uAddress As Int32
    Dim oData As Object
    Dim bVerify As Boolean
    Dim bCallback As ThreadCallback

    Sub New(ByVal _UserMemoryAccess As UserMemoryAccess, ByVal _uAddress As Int32, ByVal _oData As Object, ByVal _bVerify As Boolean, ByVal _bCallback As ThreadCallback)
        Me.UserMemoryAccess = _UserMemoryAccess
        Me.uAddress = _uAddress
        Me.oData = _oData
        Me.bVerify = _bVerify
        Me.bCallback = _bCallback
    End Sub

    ''' <summary>
    ''' Any exception in the write jumps to L_Error, so the callback gets one call: False if the
    ''' write returned and True if it raised. With no callback set, the outcome is not reported.
    ''' </summary>
    Sub Write()
        On Error GoTo L_Error
        Me.UserMemoryAccess.Write(Me.uAddress, Me.oData, Me.bVerify)

        ' Kein Fehler aufgetreten
        If Not Me.bCallback Is Nothing Then Me.bCallback(False)
        Exit Sub

L_Error:
        ' Fehler aufgetreten
        If Not Me.bCallback Is Nothing Then Me.bCallback(True)
    End Sub
End Class

Friend Class ReadSerialNumberClass
    Dim NetworkManagementObj As NetworkManagement
    Dim auSerialNumber(0 To 6) As Byte      ' [in] serial number to be read
    Dim m_sConnectionParameter As String
    Dim m_sGuid As String
    Dim bCallback As ThreadCallback

    Public Sub New(ByVal _auSerialNumber() As Byte, ByVal _sConnectionParameter As String, ByVal _sGuid As String, ByVal _bCallback As ThreadCallback)
        ' Only the array reference is stored, replacing the seven-byte array above, so later
        ' changes by the caller are seen here.
        Me.auSerialNumber = _auSerialNumber
        Me.m_sConnectionParameter = _sConnectionParameter
        Me.m_sGuid = _sGuid
        Me.bCallback = _bCallback
    End Sub

    Public Sub Read()
        Dim oIndividualAddress
        Dim ClassCreatorObj As ClassCreator
        Dim ConnectionObj As ConnectionObject

        ' Each attempt first waits 4 seconds, then builds a fresh connection, so any failure
        ' simply leads to the next attempt.
        Do
            Call Threading.Thread.Sleep(4000)
            ClassCreatorObj = New ClassCreator
            ConnectionObj = ClassCreatorObj.CreateInstanceLic("Falcon.ConnectionObject.1", tagCLSCTX.CLSCTX_LOCAL_SERVER, "", "Demo")
            ConnectionObj.Mode = ConnectionMode.ConnectToBus

            Dim oParameter As Object = Me.m_sConnectionParameter
            Dim oError As DeviceOpenError
            Try
                ' A GUID such as abc is sent as {abc}. An exception here skips to the loop test
                ' and retries.
                oError = ConnectionObj.Open2("{" + Me.m_sGuid + "}", oParameter)
            Catch ex As Exception
                Continue Do
            End Try

            If oError = DeviceOpenError.NoError Then ' OK
                NetworkManagementObj = New NetworkManagement
                NetworkManagementObj.Connection = ConnectionObj

                Try
                    ' An exception leaves oIndividualAddress as Nothing, so the loop tries again.
                    oIndividualAddress = Me.NetworkManagementObj.IndividualAddressReadBySerialNumber(Me.auSerialNumber)
                Catch ex As Exception
                    ' Kein Konnektor vorhanden
                End Try

                ' Close linked connection to driver
                Try
                    ConnectionObj.Mode = ConnectionMode.Disconnect
                Catch ex As Exception
                End Try
            End If

            ' Nach Aufruf von IndividualAddressReadBySerialNumber
            ' muss immer IsNothing(..) geprüft werden
        Loop Until Not IsNothing(oIndividualAddress) Or IsArray(oIndividualAddress)

#If LOCAL <> 1 Then
        ' This is only compiled when LOCAL is not 1. The connection was already set to Disconnect
        ' inside the loop.
        ConnectionObj.Mode = ConnectionMode.Disconnect
        If Not Me.bCallback Is Nothing Then Me.bCallback(False)
#End If
    End Sub
End Class

Module Module1
Public fMainForm As frmMain
Public fInfoForm As frmInfo

Sub Main()
        ' Both forms exist before the message loop starts, so code using fInfoForm finds it set.
        fMainForm = New frmMain
        fInfoForm = New frmInfo
        Call Application.Run(fMainForm)
    End Sub

End Module
