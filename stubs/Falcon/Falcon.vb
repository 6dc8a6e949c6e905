' Stand-in for the Falcon KNX driver and bus, whose COM interop can't be had here (see README).
Public Enum tagCLSCTX
    CLSCTX_LOCAL_SERVER
End Enum

Public Enum ConnectionMode
    Disconnect
    ConnectToBus
End Enum

Public Enum DeviceOpenError
    NoError
End Enum

Public Class ClassCreator
    Public Function CreateInstanceLic(ByVal sProgId As String, ByVal uContext As tagCLSCTX, ByVal sServer As String, ByVal sLicence As String) As Object
        If sProgId <> "Falcon.ConnectionObject.1" Then Throw New ArgumentException(sProgId)
        Return New ConnectionObject
    End Function
End Class

Public Class ConnectionObject
    Public Mode As ConnectionMode
    Friend sFolder As String

    Public Function Open2(ByVal sGuid As String, ByVal oParameter As Object) As DeviceOpenError
        Me.sFolder = oParameter
        Return DeviceOpenError.NoError
    End Function
End Class

Public Class NetworkManagement
    Public Connection As ConnectionObject

    Public Function IndividualAddressReadBySerialNumber(ByVal auSerialNumber() As Byte) As Object
        Dim sFile = IO.Path.Combine(Me.Connection.sFolder, BitConverter.ToString(auSerialNumber).Replace("-", ""))
        If IO.File.Exists(sFile) Then Return IO.File.ReadAllText(sFile).Trim()
        Return Nothing
    End Function
End Class

Public Class UserMemoryAccess
    Public Connection As ConnectionObject

    Public Sub Write(ByVal uAddress As Int32, ByVal oData As Object, ByVal bVerify As Boolean)
        Dim auData As Byte() = oData
        Using oStream As New IO.FileStream(IO.Path.Combine(Me.Connection.sFolder, "memory"), IO.FileMode.OpenOrCreate)
            oStream.Position = uAddress
            oStream.Write(auData, 0, auData.Length)
            If Not bVerify Then Return
            oStream.Position = uAddress
            Dim auRead(auData.Length - 1) As Byte
            oStream.Read(auRead, 0, auRead.Length)
            If Not auRead.SequenceEqual(auData) Then Throw New IO.IOException("Verify failed")
        End Using
    End Sub
End Class
