Imports System.Text.RegularExpressions

Public Class License

    ''' <summary>
    ''' Callers can pass a license path, and a blank or missing one falls back to BridaTor.lic
    ''' beside the executing assembly. Whatever the file holds, the method returns a LicenseInfo
    ''' rather than throwing, because every failure inside the Try ends up as Unregistered.
    ''' </summary>
    Public Shared Function Check(Optional sFile As String = "") As LicenseInfo
        Dim oResult As New LicenseInfo()

        If sFile = "" OrElse Not IO.File.Exists(sFile) Then
            ' Look for license file in the directory the app is running from
            sFile = IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), "BridaTor.lic")
            If Not IO.File.Exists(sFile) Then
                oResult.RegInfo = "Unregistered! Invalid License Key!"
                oResult.Customer = "Unregistered"
                oResult.LicenseNumber = "N/A"
                oResult.Status = LicenseStatus.Unregistered
                Return oResult
            End If
        End If

        ' These defaults stand unless a later branch replaces them, so a key that decrypts but
        ' never reaches a verdict still reads as Unregistered.
        oResult.RegInfo = "Unregistered!!"
        oResult.Status = LicenseStatus.Unregistered

        Try
            Dim sRegString As String = IO.File.ReadAllText(sFile)
            Dim SECRET_KEY As String = "YOUR_LICENSE_KEY_HEX"

            Dim blnTempActivationKey As Boolean

            sRegString = sRegString.Replace(vbCr, "")
            sRegString = sRegString.Replace(vbLf, "")

            ' check if "licensed to" key begins in response
            Dim intSeperatorIndex As Integer = InStrRev(sRegString, "----------------------------------------------------------------")
            If intSeperatorIndex > 0 Then   ' remove the "licensed to" part
                ' InStrRev finds the last separator and returns a 1-based position p, so the
                ' 0-based Substring(p + 63) starts 64 characters after the separator begins. With
                ' p = 1, the text from index 64 on is kept.
                sRegString = sRegString.Substring(intSeperatorIndex + 63)
            End If

            sRegString = Trim(sRegString)

            Dim objDecryptor As New CRijndael ' Create our Rijndael Managed Class, used to decrypt the key from the text file

            ' Convert the hex value string in the text file back to a hex between 0-255 and send it to the specified byte array (sRegStringEncryptedArray)
            Dim sRegStringEncryptedArray() As Byte = objDecryptor.hexStrToByteArray(sRegString)

            Dim sRegStringDecrypted() As Byte = objDecryptor.decryptData(sRegStringEncryptedArray, objDecryptor.hexStrToByteArray(SECRET_KEY), CRijndael.CIPHER_MODE.CBC)

            ' When bytes 1 to 3 are zero, the data is shifted left by four bytes to drop that
            ' leading block. An array shorter than four bytes throws here and is reported as
            ' Unregistered by the Catch.
            If sRegStringDecrypted IsNot Nothing AndAlso sRegStringDecrypted(1) = 0 And sRegStringDecrypted(2) = 0 And sRegStringDecrypted(3) = 0 Then
                System.Buffer.BlockCopy(sRegStringDecrypted, 4, sRegStringDecrypted, 0, UBound(sRegStringDecrypted) - 4)
            End If

            Dim strRegStringDecrypt As String = objDecryptor.baToStr(sRegStringDecrypted, -1, -1)

            oResult.Customer = GetItemData(strRegStringDecrypt, "Customer Name")
            oResult.LicenseNumber = GetItemData(strRegStringDecrypt, "License Number")
            ' ParseExact throws on an empty or malformed "Licensed On" value, so a key without a
            ' yyyyMMdd date fails as a whole, even on the UserID and Owner path below.
            oResult.RegDate = Date.ParseExact(GetItemData(strRegStringDecrypt, "Licensed On"), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)

            If oResult.Customer.Length <= 0 Then
                Dim strUserID As String = GetItemData(strRegStringDecrypt, "UserID")
                Dim strOwner As String = GetItemData(strRegStringDecrypt, "Owner")

                ' For a temporary key, the last eight characters of UserID must be a yyyyMMdd
                ' date, and that date replaces RegDate.
                If strUserID.StartsWith("TEMP_LICENSE") Then
                    oResult.Customer = "TEMP_LICENSE"
                    oResult.RegDate = Date.ParseExact(Microsoft.VisualBasic.Right(strUserID, 8), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
                    oResult.Status = LicenseStatus.Temporary
                ElseIf strOwner.Length > 0 Then
                    oResult.Customer = strOwner
                Else
                    ' Emptying the text makes the check further down mark the key as invalid.
                    strRegStringDecrypt = ""
                End If
            End If

            ' RegDate serves as the expiry here and is parsed with no time, so the license counts
            ' as expired from midnight at the start of that day.
            If oResult.Customer.StartsWith("TEMP_LICENSE") Then
                oResult.Customer = "Unregistered - Temp License"
                blnTempActivationKey = True
                If Now > oResult.RegDate Then
                    ' Temporary license has expired
                    oResult.RegInfo = "Unregistered - Program Expired!!! " & oResult.RegDate
                    oResult.Status = LicenseStatus.Expired
                Else
                    oResult.RegInfo = "Unregistered - Program Expires: " & oResult.RegDate
                    oResult.Status = LicenseStatus.Temporary
                End If
            Else
                blnTempActivationKey = False
            End If

            ' Temporary keys skip both branches and keep the Status set above.
            If strRegStringDecrypt.Length < 1 Then
                oResult.RegInfo = "Unregistered! Invalid License Key!"
                oResult.Customer = "Unregistered"
                oResult.Status = LicenseStatus.Unregistered
            ElseIf Not blnTempActivationKey Then  ' Not a temp file
                oResult.RegInfo = "Registered To: " & oResult.Customer
                oResult.Status = LicenseStatus.Registered
            End If
        Catch ex As Exception
            oResult.RegInfo = "Unregistered! Invalid License Key!"
            oResult.Customer = "Unregistered"
            oResult.Status = LicenseStatus.Unregistered
        End Try

        Return oResult

    End Function

    Private Shared Function GetItemData(strInput As String, strItem As String) As String
        Dim result As String

        ' Each item is read as "Name = value" up to the end of its line. Regex.Match never returns
        ' Nothing, and with ExplicitCapture the group count is 2 whether the match succeeds or
        ' not. A failed match therefore yields an empty Value, so a missing item returns "".
        Dim m As Match = Regex.Match(strInput, strItem & " = (?<Value>.+)", RegexOptions.ExplicitCapture)
        If m IsNot Nothing AndAlso m.Groups.Count > 1 Then
            result = m.Groups("Value").Value.Trim
        Else
            result = ""
        End If

        Return result
    End Function

    ''' <summary>
    ''' The numeric values are Registered 0, Expired 1, Unregistered 2 and Temporary 3.
    ''' </summary>
    Public Enum LicenseStatus
        Registered = 0
        Expired
        Unregistered
        Temporary
    End Enum

    Public Class LicenseInfo
        Public Property Customer As String
        Public Property LicenseNumber As String
        Public Property RegInfo As String
        ''' <summary>
        ''' RegDate stays Nothing when the license file is missing or decoding fails before the date
        ''' is parsed.
        ''' </summary>
        Public Property RegDate As Date?
        Public Property Status As LicenseStatus
    End Class

End Class
