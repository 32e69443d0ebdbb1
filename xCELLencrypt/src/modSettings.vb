Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

''' <summary>
''' The add-in's settings file (user.dat) and licence file (license.xml), kept in the settings folder
''' that the installer fills. The installer takes this file too.
''' </summary>
Module modSettings
    Friend g_Settings As New Dictionary(Of String, String)
    ' Outside the application folder, so that no uninstall resets the trial.
    Friend ReadOnly g_SetFold As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\xCELLencrypt"

    ''' <summary>
    ''' Reads the settings and the licence into g_Settings, adding what the file does not hold:
    ''' MachineID, and LicRestrict from a Trial licence. Called by connect.OnConnection.
    ''' </summary>
    Friend Sub initialize()
        g_Settings = ReadSettingsFromFile(g_SetFold & "\user.dat")
        g_Settings("MachineID") = generateMachineID()
        Dim dictLicense As Dictionary(Of String, String) = ChkLicenseFile(g_SetFold & "\license.xml")
        Dim sRestrict As String = Nothing
        If Not dictLicense("LicenseType").Equals("Trial") OrElse Not dictLicense.TryGetValue("TrialRestriction", sRestrict) OrElse Not IsNumeric(sRestrict) Then
            Throw New ApplicationException("Your xCELLencrypt license is not valid. [203]")
        End If
        g_Settings.Add("LicRestrict", sRestrict)
    End Sub

    Friend Function ReadSettingsFromFile(ByVal sSetFile As String) As Dictionary(Of String, String)
        Dim pcol As New Dictionary(Of String, String)
        Try
            If File.Exists(sSetFile) Then
                Dim securePassword As New SecureString
                For Each c As Char In generateMachineID()
                    securePassword.AppendChar(c)
                Next
                clsSymmetricEncr.AlgorithmName = "RIJNDAEL"
                clsSymmetricEncr.gSalt = "bleP4bp/4GfCH5j53a+jsk/0crx/CaF71zbzbl3GGjrA"
                Dim ms As MemoryStream = clsSymmetricEncr.DecryptString2(ProtectedData.Unprotect(File.ReadAllBytes(sSetFile), Nothing, DataProtectionScope.LocalMachine), Nothing, securePassword, Nothing, 0)
                ProtectedMemory.Unprotect(ms.GetBuffer(), MemoryProtectionScope.SameLogon)

                Dim xmlDOM As New XmlDocument
                xmlDOM.PreserveWhitespace = True
                xmlDOM.LoadXml(Encoding.UTF8.GetString(ms.ToArray).Remove(0, 1).Trim)
                For Each sN As String In xmlDOM.GetElementsByTagName("settings").Item(0).InnerXml.Trim.Split(Environment.NewLine)
                    pcol.Add(sN.Trim.Substring(sN.Trim.IndexOf("<") + 1, sN.Trim.IndexOf(">") - 1), sN.Trim.Substring(sN.Trim.IndexOf(">") + 1, sN.Trim.IndexOf("</") - sN.Trim.IndexOf(">") - 1))
                Next
                ms.Flush()
                ms.Dispose()
            Else
                Throw New ApplicationException("Unable to read your xCELLencrypt settings file. [101]")
            End If
            Return pcol
        Catch ex As Exception
            Throw New ApplicationException("Unable to read your xCELLencrypt settings file. [101]")
        End Try
    End Function
    ''' <summary>
    ''' Writes g_Settings to sSetFile in the form that createSettingsFile writes. LicRestrict is
    ''' read from the licence at each load and is not stored.
    ''' </summary>
    Friend Sub saveSettingsFile(ByVal sSetFile As String)
        clsSymmetricEncr.AlgorithmName = "RIJNDAEL"
        clsSymmetricEncr.gSalt = "bleP4bp/4GfCH5j53a+jsk/0crx/CaF71zbzbl3GGjrA"
        Dim ms As New MemoryStream
        Dim oXmlSettings As New XmlWriterSettings
        oXmlSettings.Indent = True
        Using xWriter = XmlWriter.Create(ms, oXmlSettings)
            xWriter.WriteStartDocument(True)
            xWriter.WriteStartElement("root")
            xWriter.WriteStartElement("settings")
            For Each q As KeyValuePair(Of String, String) In g_Settings
                If Not q.Key.Equals("LicRestrict") Then
                    xWriter.WriteStartElement(q.Key)
                    xWriter.WriteString(q.Value)
                    xWriter.WriteEndElement()
                End If
            Next
            xWriter.WriteEndDocument()
        End Using
        Dim securePassword As New SecureString
        For Each c As Char In generateMachineID()
            securePassword.AppendChar(c)
        Next
        ms.Capacity = (CInt(ms.Capacity / 16) + 1) * 16
        ProtectedMemory.Protect(ms.GetBuffer(), MemoryProtectionScope.SameLogon)
        Dim encryptedSettings() As Byte = clsSymmetricEncr.EncryptString2(ms, Nothing, securePassword, 0)
        File.WriteAllBytes(sSetFile, ProtectedData.Protect(encryptedSettings, Nothing, DataProtectionScope.LocalMachine))
    End Sub

    ''' <summary>
    ''' Reads license.xml: each element under its root element, by name (at least LicenseType and,
    ''' for a trial, TrialRestriction).
    ''' </summary>
    Friend Function ChkLicenseFile(ByVal sLicFile As String) As Dictionary(Of String, String)
        Dim dictLicense As New Dictionary(Of String, String)
        Try
            Dim xmlDOM As New XmlDocument
            xmlDOM.Load(sLicFile)
            For Each oNode As XmlNode In xmlDOM.DocumentElement.SelectNodes("*")
                dictLicense(oNode.Name) = oNode.InnerText.Trim
            Next
            If Not dictLicense.ContainsKey("LicenseType") Then Throw New XmlException("LicenseType")
        Catch ex As Exception
            Throw New ApplicationException("Unable to read your xCELLencrypt license file. [201]")
        End Try
        Return dictLicense
    End Function

    ''' <summary>
    ''' KeyOwner is the machine ID that a key file protected to one computer carries in front of its
    ''' 32-byte key (Form1 makes it with clsSymmetricEncr.GenerateKey), and "" for a plain key file.
    ''' </summary>
    Friend Function readKeyFile(ByVal sKeyFile As String) As Dictionary(Of String, String)
        Dim dictKeyInfo As New Dictionary(Of String, String)
        Dim iOwnerSize As Integer = generateMachineID().Length
        Dim sOwner As String = ""
        If FileLen(sKeyFile) = iOwnerSize + 32 Then
            sOwner = clsSymmetricEncr.ReadKeyOwner(sKeyFile, iOwnerSize)
            sOwner = sOwner.Substring(0, sOwner.LastIndexOf(":"))
        End If
        dictKeyInfo.Add("KeyOwner", sOwner)
        Return dictKeyInfo
    End Function
End Module
