Imports System.IO
Imports BridaTor.VM
Imports Xunit

Public Class LicenseTests

    <Fact>
    Public Sub MissingFileIsUnregistered()
        ' A random name under the temp folder makes sure no licence file exists at that path.
        Dim info = License.Check(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".lic"))
        Assert.Equal(License.LicenseStatus.Unregistered, info.Status)
        Assert.Equal("Unregistered", info.Customer)
    End Sub

    <Fact>
    Public Sub MalformedFileIsUnregistered()
        Dim file As String = Path.GetTempFileName()
        Try
            ' The first input has no licence layout at all. The second has the expected lines, but
            ' its key does not verify.
            For Each content In {"not a licence", "Licensed to: X" & vbCrLf & New String("-"c, 64) & vbCrLf & "00112233445566778899AABBCCDDEEFF"}
                IO.File.WriteAllText(file, content)
                Dim info = License.Check(file)
                Assert.Equal(License.LicenseStatus.Unregistered, info.Status)
                ' A malformed file reports the invalid-key message. A missing file instead reports
                ' only the customer name "Unregistered".
                Assert.Equal("Unregistered! Invalid License Key!", info.RegInfo)
            Next
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class
