Imports Interop.MSNETOBJLib

''' <summary>
''' ComVisible(False) hides the class from COM. It obtains DRM licenses from a SOAP service, stores
''' them through the RMGetLicense COM object, keeps root-license expiry in the registry, and
''' decrypts file paths.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Class cSylazaLicense

    ''' <summary>
    ''' sysk32 holds the UTF-8 bytes of a Base64 text that _SystemkTask turns into the DES key for
    ''' GetFilePath.
    ''' </summary>
    Private sysk32() As Byte
    ''' <summary>
    ''' This lock serialises StoreLicense calls, since both license requests may run on different
    ''' threads.
    ''' </summary>
    Private LockStoreLicense As New Object

    Public Sub New(ByVal initData() As Byte)

        sysk32 = initData
        Dim tmpKeyID As String = Media.local("local-license-keyid")
        ' The setting has the form "yyyy-MM-dd HH:mm:ss KeyID": the first 19 characters are the
        ' date, index 19 is a space, and the key id starts at 20. "0" means no root license. When
        ' the registry date differs from the setting, the registry is rewritten. A value that is
        ' too short throws, and the error is ignored.
        If Media.local("local-license-keyid") = "0" Then Exit Sub
        Try
            If tmpKeyID.Substring(0, 19) <> _GetActualSystemKeyNotBefore(tmpKeyID.Substring(20)) Then
                _saveDRMrootKey(tmpKeyID.Substring(20), tmpKeyID.Substring(0, 19))
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The content GUID is converted to the Base64 CID, wrapped in an IssueLeafLicenses SOAP
    ''' request with the user's credentials and DRM system info, and posted. The &lt;License&gt;
    ''' part of the reply is then stored. Any exception is logged and returns False.
    ''' </summary>
    Public Function GetDRMforCID(ByVal ContentID As String) As Boolean

        Dim xmlRequest As String
        Dim xmlResponse As String

        Dim myRMGetLicense As New Interop.MSNETOBJLib.RMGetLicenseClass

        Dim WebClientInfo As String

        WebClientInfo = myRMGetLicense.GetSystemInfo

        xmlRequest = String.Empty
        xmlResponse = String.Empty
        Dim cidString As String = _ContentID2CID(ContentID)

        Try

            ' Escaping the angle brackets lets the system-info XML travel as text inside
            ' ClientInfo. _GetLicenseString reverses the same two escapes on the reply.
            WebClientInfo = Replace(WebClientInfo, "<", "&lt;")
            WebClientInfo = Replace(WebClientInfo, ">", "&gt;")

            xmlRequest = "<?xml version=""1.0"" encoding=""utf-8""?>" & _
                        "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">" & _
                          "<soap:Body>" & _
                            "<IssueLeafLicenses xmlns=""https://license.vendor.example/Dvc/Server/Las/"">" & _
                              "<request>" & _
                                "<Username>" & User.izyUser & "</Username>" & _
                                "<Password>" & User.izyPass & "</Password>" & _
                                "<DRMVersion>" & myRMGetLicense.GetDRMSecurityVersion & "</DRMVersion>" & _
                                "<ClientInfo>" & WebClientInfo & "</ClientInfo>" & _
                                "<SID>" & User.izySubscriptionName & "</SID>" & _
                                "<CID>" & _
                                  "<string>" & cidString & "</string>" & _
                                "</CID>" & _
                              "</request>" & _
                            "</IssueLeafLicenses>" & _
                          "</soap:Body>" & _
                        "</soap:Envelope>"
            Dim headers As New Net.WebHeaderCollection
            With headers
                .Item("UserAgent") = "Mozilla/4.0 (compatible; MSIE 6.0; MS Web Services Client Protocol 2.0.50727.42)"
                .Item("ContentType") = "text/xml; charset=utf-8"
                .Item("SOAPAction") = """https://license.vendor.example/Dvc/Server/Las/IssueLeafLicenses"""
            End With
            ' The timeout comes from the catalogue/sylaza/timeout/getlicense setting in
            ' GlobalSettings.
            xmlResponse = Http.SendData("https://license.vendor.example/dvc/las/sylaza.asmx", xmlRequest, GlobalSettings.<catalogue>.<sylaza>.<timeout>.<getlicense>.Value, headers, Nothing, 2, False)

            SyncLock LockStoreLicense
                myRMGetLicense.StoreLicense(_GetLicenseString(xmlResponse))
            End SyncLock

            GetDRMforCID = True
            Exit Function
        Catch ex As Exception
            Log.Add("cSylazaLicense.GetDRMforCID", ex.Message, cLog.msgType.critical)
            GetDRMforCID = False
        End Try
    End Function

    '--- This method create the Root Certificate license
    Public Function _GetDRMrootForKeyID(ByVal KeyID As String, ByVal notAfter As String) As Boolean

        ' Same request flow as GetDRMforCID, but it calls IssueRootLicense and sends KeyID
        ' unchanged as the CID. After storing, it records notAfter in the database, the settings
        ' and the registry, then rechecks licensed songs. Failures in that bookkeeping are only
        ' logged and still return True. Only a failed request or store returns False.
        Dim xmlRequest As String
        Dim xmlResponse As String

        Dim myRMGetLicense As New Interop.MSNETOBJLib.RMGetLicenseClass

        Dim WebClientInfo As String

        WebClientInfo = myRMGetLicense.GetSystemInfo

        xmlRequest = String.Empty
        xmlResponse = String.Empty

        Try

            WebClientInfo = Replace(WebClientInfo, "<", "&lt;")
            WebClientInfo = Replace(WebClientInfo, ">", "&gt;")

            xmlRequest = "<?xml version=""1.0"" encoding=""utf-8""?>" & _
                        "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">" & _
                          "<soap:Body>" & _
                            "<IssueRootLicense xmlns=""https://license.vendor.example/Dvc/Server/Las/"">" & _
                              "<request>" & _
                                "<Username>" & User.izyUser & "</Username>" & _
                                "<Password>" & User.izyPass & "</Password>" & _
                                "<DRMVersion>" & myRMGetLicense.GetDRMSecurityVersion & "</DRMVersion>" & _
                                "<ClientInfo>" & WebClientInfo & "</ClientInfo>" & _
                                "<SID>" & User.izySubscriptionName & "</SID>" & _
                                "<CID>" & _
                                  "<string>" & KeyID & "</string>" & _
                                "</CID>" & _
                              "</request>" & _
                            "</IssueRootLicense>" & _
                          "</soap:Body>" & _
                        "</soap:Envelope>"
            Dim headers As New Net.WebHeaderCollection
            With headers
                .Item("UserAgent") = "Mozilla/4.0 (compatible; MSIE 6.0; MS Web Services Client Protocol 2.0.50727.42)"
                .Item("ContentType") = "text/xml; charset=utf-8"
                .Item("SOAPAction") = """https://license.vendor.example/Dvc/Server/Las/IssueRootLicense"""
            End With

            xmlResponse = Http.SendData("https://license.vendor.example/dvc/las/sylaza.asmx", xmlRequest, GlobalSettings.<catalogue>.<sylaza>.<timeout>.<getlicense>.Value, headers, Nothing, 2, False)

            SyncLock LockStoreLicense
                myRMGetLicense.StoreLicense(_GetLicenseString(xmlResponse))
            End SyncLock
            Try
                Dim db As SQLite.SQLiteConnection = Nothing

                ' Single quotes are doubled so both values stay inside their SQL string literals.
                SQL.SQLexecute(db, "UPDATE license SET notafter='" & Replace(notAfter, "'", "''") & "' WHERE kid='" & Replace(KeyID, "'", "''") & "'", True)

                ' Written in the "notAfter KeyID" format that the constructor parses back by
                ' position.
                Media.local("local-license-keyid") = notAfter & " " & KeyID

                _saveDRMrootKey(KeyID, notAfter)
                Media.local.CheckLicensedSongs()
            Catch ex As Exception
                Log.Add("cSylazaLicense._GetDRMrootForKeyID", ex.Message, cLog.msgType.critical)
            End Try

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes HKCU\Software\izyPlayer\license, with the value named KeyID holding notAfter, which
    ''' _GetActualSystemKeyNotBefore reads back. A failure shows a message box and is logged, not
    ''' thrown.
    ''' </summary>
    Private Sub _saveDRMrootKey(ByVal KeyID As String, ByVal notAfter As String)
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            Dim skey As Microsoft.Win32.RegistryKey
            Dim lkey As Microsoft.Win32.RegistryKey
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
            skey = regKey.CreateSubKey("izyPlayer")
            lkey = skey.CreateSubKey("license")
            lkey.SetValue(KeyID, notAfter)
            regKey.Close()
        Catch ex As Exception
            MsgBox("Zápis do registru selhal!" & vbNewLine & ex.Message, vbCritical)
            Log.Add("cSylazaLicense._saveDRMrootKey", "Zápis do registru selhal: " & ex.Message, cLog.msgType.critical)
        End Try
    End Sub

    ''' <summary>
    ''' The DES key comes from _SystemkTask, and the Base64 input is decrypted in ECB mode and read
    ''' as ASCII. Any failure, such as bad Base64, a wrong key or bad padding, is logged as
    ''' information and yields "".
    ''' </summary>
    Public Function GetFilePath(ByVal encryptedString As String) As String
        Try
            Dim encryptedBytes() As Byte
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider

            des.Key = Convert.FromBase64String(_SystemkTask(System.Text.Encoding.UTF8.GetString(sysk32)))

            des.Mode = Security.Cryptography.CipherMode.ECB


            encryptedBytes = Convert.FromBase64String(encryptedString)
            GetFilePath = System.Text.Encoding.ASCII.GetString(des.CreateDecryptor().TransformFinalBlock(encryptedBytes, 0, encryptedBytes.Length))
        Catch ex As Exception
            Log.Add("GetFilePath", ex.Message, cLog.msgType.information)
            GetFilePath = ""
        End Try

    End Function

    ''' <summary>
    ''' The decoded bytes are reversed. Reversed positions 0–3 and the last four form the 8-byte DES
    ''' key, and everything between is the ciphertext. For example, 24 bytes give an 8-byte key and
    ''' 16 ciphertext bytes, and alteredlength 15 sizes _ebox to exactly 16. The ciphertext is
    ''' reversed back, decrypted in ECB mode and returned as Base64 for GetFilePath.
    ''' </summary>
    Private Function _SystemkTask(ByVal input As String)

        Dim originalByte() As Byte = Convert.FromBase64String(input)

        Dim alteredlength As Integer = originalByte.Length - 9

        Dim _sbox(7) As Byte

        Dim _ebox(alteredlength) As Byte

        System.Array.Reverse(originalByte)

        Dim counter = 0

        Dim counterEBox = 0

        For i = 0 To originalByte.Length - 1

            If i > 3 And i <= originalByte.Length - 5 Then

                _ebox(counterEBox) = originalByte(i)

                counterEBox += 1

            Else

                _sbox(counter) = originalByte(i)

                counter += 1

            End If

        Next

        System.Array.Reverse(_ebox)

        Dim descrypt As New System.Security.Cryptography.DESCryptoServiceProvider()

        descrypt.Key = _sbox

        descrypt.Mode = Security.Cryptography.CipherMode.ECB

        Dim finaldecryption As Byte() = descrypt.CreateDecryptor().TransformFinalBlock(_ebox, 0, _ebox.Length)

        Return Convert.ToBase64String(finaldecryption)

    End Function

    ''' <summary>
    ''' InStr is 1-based, and the 9 skips the 9 characters of "&lt;License&gt;". For example,
    ''' "&lt;License&gt;AB&lt;/License&gt;" gives offset1 1 and offset2 12, so Mid(data, 10, 2) =
    ''' "AB". With neither tag present, the length is negative, Mid throws, and "" is returned.
    ''' </summary>
    Private Function _GetLicenseString(ByVal data As String) As String
        Try
            ' Replace encoded characters
            data = Replace(data, "&lt;", "<")
            data = Replace(data, "&gt;", ">")

            ' Find license section
            Dim offset1 As Long = InStr(data, "<License>")
            Dim offset2 As Long = InStr(data, "</License>")

            ' Return the section
            Return Mid(data, offset1 + 9, offset2 - offset1 - 9)
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Hyphens are dropped, the 32 hex digits become 16 bytes, and the first three groups are
    ''' byte-reversed, giving the byte order .NET Guid uses. For example, "00112233-4455-6677-…"
    ''' starts 33 22 11 00 55 44 77 66. The result is Base64, and malformed hex returns "".
    ''' </summary>
    Private Function _ContentID2CID(ByVal value As String) As String
        Try
            value = Replace(value, "-", "")

            Dim ContentIdBytes(15) As Byte
            Dim Content2IdBytes(15) As Byte
            Dim n As Integer
            '
            ' convert ContentID string to bytes
            '
            For n = 1 To 16
                ContentIdBytes(n - 1) = Convert.ToByte(Convert.ToInt32(Mid(value, (n * 2) - 1, 2), 16))
            Next


            Content2IdBytes = DirectCast(ContentIdBytes.Clone(), Byte())

            Content2IdBytes(0) = ContentIdBytes(3)
            Content2IdBytes(1) = ContentIdBytes(2)
            Content2IdBytes(2) = ContentIdBytes(1)
            Content2IdBytes(3) = ContentIdBytes(0)
            Content2IdBytes(4) = ContentIdBytes(5)
            Content2IdBytes(5) = ContentIdBytes(4)
            Content2IdBytes(6) = ContentIdBytes(7)
            Content2IdBytes(7) = ContentIdBytes(6)

            ' convert the swapped guid bytes to the base64 string
            Dim base64String As String = Convert.ToBase64String(Content2IdBytes)

            Return base64String
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' The date stored in the registry for the key is compared with NotAfter by day only. When it
    ''' is earlier, a new root license is fetched. A missing entry reads as zeros, which _myDate
    ''' maps to 1970, so it always counts as earlier. The reply is fixed to Yes, and the two listed
    ''' accounts skip the request.
    ''' </summary>
    Public Sub CheckRootLicense(ByVal NotAfter As String, ByVal rootKeyID As String)
        Dim actualNotBefore As String
        Dim md As Date
        Dim dif As TimeSpan

        actualNotBefore = ""

        Try
            If NotAfter = "" Then Exit Sub
            actualNotBefore = _GetActualSystemKeyNotBefore(rootKeyID)
            If actualNotBefore = "error" Then
                Log.Add("cSylazaLicense.CheckRootLicense", "Proces overeni platnosti licence selhal", cLog.msgType.critical)

                Exit Sub
            End If
            md = _myDate(actualNotBefore)
            dif = md.Subtract(_myDate(NotAfter))

            If dif.TotalDays < 0 Then
                Log.Add("cSylazaLicense.CheckRootLicense", "Auto answer", cLog.msgType.critical)
                Dim answer As MsgBoxResult = MsgBoxResult.Yes
                If answer = MsgBoxResult.Yes Then
                    If User.izyUser = "izyplayer" Or User.izyUser.ToLower = "solsatix.cz" Then Exit Sub

                    If _GetDRMrootForKeyID(rootKeyID, NotAfter) Then
                        Log.Add("cSylazaLicense.CheckRootLicense", "Kořenová licence byla úspěšně importována (" & actualNotBefore & ")", cLog.msgType.information)
                    Else
                        ' The zero date marks a missing registry entry, so the expiry sentence is
                        ' left out of the broadcast message.
                        Clients.broadcast(<event name="onMsgbox">
                                              <text><%= "Pravděpodobně již máte službu izyPředplatné na účet <strong>" & User.izyUser & "</strong> aktivovanou na dvou jiných počítačích a počet licencí je tedy vyčerpán." & IIf(actualNotBefore = "0000-00-00 00:00:00", "", "<br/><br/>Kořenové licence na tomto počítači je platná do:<br/><em>" & actualNotBefore & "</em>") %></text>
                                              <title>Upozornění</title>
                                              <type>warning</type>
                                              <delay>30</delay>
                                          </event>)
                        Log.Add("cSylazaLicense.CheckRootLicense", "Získání licence selhalo", cLog.msgType.critical)
                    End If
                End If
            Else
                ' A stored date on or after NotAfter only logs the current license date.
                Log.Add("cSylazaLicense.CheckRootLicense", "LICENSE (" & User.izyUser & "): " & actualNotBefore, cLog.msgType.information)
            End If
        Catch ex As Exception
            MsgBox("Nepodařilo se ověřit platnost licence (" & User.izyUser & ")", MsgBoxStyle.Critical)
            Log.Add("cSylazaLicense.CheckRootLicense", "Nepodařilo se ověřit platnost licence (" & User.izyUser & ")", cLog.msgType.critical)
        End Try
    End Sub

    ''' <summary>
    ''' A missing key makes OpenSubKey return Nothing, so GetValue throws. Both that case and a
    ''' missing value return the zero date "0000-00-00 00:00:00".
    ''' </summary>
    Private Function _GetActualSystemKeyNotBefore(ByVal RootKey As String) As String
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            Dim result As Object
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\izyPlayer\license", False)
            result = regKey.GetValue(RootKey, "0000-00-00 00:00:00")
            regKey.Close()
            Return result
        Catch ex As Exception
            Return "0000-00-00 00:00:00"
        End Try
    End Function

    ''' <summary>
    ''' Runs the program without a window and returns everything it wrote to standard output.
    ''' Reading to the end before WaitForExit keeps a full output pipe from blocking the child.
    ''' </summary>
    Private Function _ExecuteDOSCmd(ByVal exe As String, _
      Optional ByVal args As String = "") As String
        Dim result As String = ""

        Dim p As New Process
        p.StartInfo.FileName = exe

        If args <> "" Then
            p.StartInfo.Arguments = args
        End If

        p.StartInfo.UseShellExecute = False
        p.StartInfo.RedirectStandardOutput = True
        p.StartInfo.CreateNoWindow = True
        p.Start()

        result = p.StandardOutput.ReadToEnd()

        p.WaitForExit()

        Return result
    End Function

    ''' <summary>
    ''' Only the first 10 characters, as "yyyy-MM-dd", are used, so the time part is ignored. Short
    ''' input, non-numeric parts or an impossible date such as all zeros all give 1970-01-01.
    ''' </summary>
    Private Function _myDate(ByVal strDate As String) As Date
        Try
            Dim datumCast() As String
            datumCast = strDate.Substring(0, 10).Split("-")
            _myDate = New Date(CInt(datumCast(0)), CInt(datumCast(1)), CInt(datumCast(2)))

        Catch ex As Exception
            _myDate = New Date(1970, 1, 1)
        End Try
    End Function
End Class
