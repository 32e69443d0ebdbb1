' Collects machine facts from WMI and the registry (network adapter, processor, disk and volume
' identifiers, the installed Excel version with its install drive and path, Office and Windows
' product IDs, .NET 4 presence) and hashes strings or files with a chosen algorithm.
' generateMachineID ties these together: it reads the Excel version, uses it to find Excel's
' install drive, takes that volume's serial, hashes the combination with MD5 and formats it as a
' dashed key. Most getters use On Error Resume Next, so a failing WMI or registry read is skipped
' rather than thrown, and the function can fall through to return Nothing. The Excel lookups rely
' on getOSarchitecture and getExcelArchitecture to choose between the native and the Wow6432Node
' registry view.
Imports System.Security.Cryptography
Imports System.Management
Imports Microsoft.Win32
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Module modGetSystemInfo
#Region "Hardware"
    ''' <summary>
    ''' Returns element 0 of the IPAddress array of the first IP-enabled adapter. If no adapter is
    ''' enabled, the loop ends without a Return and the result is Nothing.
    ''' </summary>
    Friend Function getIPaddress() As String
        On Error Resume Next
        Dim mc As ManagementClass = New ManagementClass("Win32_NetworkAdapterConfiguration")
        Dim arrIPaddress() As String

        For Each mo As ManagementObject In mc.GetInstances()
            If CBool(mo("IPEnabled")) = True Then
                arrIPaddress = CStr(mo("IPAddress")(0)).Split(New Char() {"."c})
                Return String.Join(".", arrIPaddress)
            End If
        Next mo
    End Function
    ''' <summary>
    ''' Only the first IP-enabled adapter sets MACAddress; later adapters are still visited so each
    ''' one is disposed. With no enabled adapter the result is an empty string.
    ''' </summary>
    Friend Function getFirstMACaddress() As String
        On Error Resume Next
        Dim mc As ManagementClass = New ManagementClass("Win32_NetworkAdapterConfiguration")
        Dim moc As ManagementObjectCollection = mc.GetInstances()
        Dim MACAddress As String = String.Empty

        For Each mo As ManagementObject In moc
            If MACAddress = String.Empty Then
                If CBool(mo("IPEnabled")) = True Then MACAddress = mo("MacAddress").ToString()
            End If
            mo.Dispose()
        Next

        Return MACAddress
    End Function
    ''' <summary>
    ''' Returns inside the first iteration, so only the first Win32_Processor instance is read. With
    ''' no instances the function returns Nothing.
    ''' </summary>
    Friend Function getFirstCPUID() As String
        On Error Resume Next
        Dim CPUID As String = String.Empty
        Dim mc As ManagementClass = New ManagementClass("Win32_Processor")
        Dim moc As ManagementObjectCollection = mc.GetInstances()

        For Each mo As ManagementObject In moc
            If CPUID = String.Empty Then
                CPUID = mo("ProcessorId").ToString()
            End If
            mo.Dispose()
            Return CPUID
        Next
    End Function
    ''' <summary>
    ''' Only a value whose first three characters match "x86", ignoring case, counts as 32-bit. For
    ''' example, "AMD64" gives 64, while "x86" or an unset variable gives 32.
    ''' </summary>
    Friend Function getOSarchitecture() As Integer ' get OS architecture
        Dim strOSarchitecture As String = System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE")
        If Not String.IsNullOrEmpty(strOSarchitecture) Then
            ' OS is 64 bit 
            If String.Compare(strOSarchitecture, 0, "x86", 0, 3, True) <> 0 Then
                Return 64
            End If
        End If
        Return 32
    End Function
    Friend Function getExcelArchitecture(strExcelVersion As String) As Integer
        ' Keeps the text after the last dot and appends ".0". "Excel.Application.16" becomes
        ' "16.0", and "16" also becomes "16.0", because LastIndexOf returns -1 and Substring(0)
        ' keeps the whole string.
        strExcelVersion = strExcelVersion.Substring(strExcelVersion.LastIndexOf(".") + 1) + ".0"

        Dim rkExcelArchitecture As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\" + strExcelVersion + "\Excel\InstallRoot", False)
        ' Gives 64 only when the native InstallRoot key exists and the OS reports 64-bit; every
        ' other case gives 32. VB's And evaluates both operands.
        Return If(rkExcelArchitecture IsNot Nothing And getOSarchitecture() = 64, 64, 32)
    End Function
    ''' <summary>
    ''' Returns the Architecture property of the first processor, as the text of the number WMI
    ''' reports, or Nothing when there is no instance.
    ''' </summary>
    Friend Function getCPUtype() As String
        On Error Resume Next
        Dim Architecture As String = String.Empty
        Dim mc As ManagementClass = New ManagementClass("Win32_Processor")
        Dim moc As ManagementObjectCollection = mc.GetInstances()

        For Each mo As ManagementObject In moc
            If Architecture = String.Empty Then Architecture = mo("Architecture").ToString()
            mo.Dispose()
            Return Architecture
        Next
    End Function
    ''' <summary>
    ''' If a drive's Signature is missing, ToString fails and Resume Next continues at Next, so the
    ''' first drive with a readable value is returned. Nothing comes back if no drive has one.
    ''' </summary>
    Friend Function getHardDriveSerial() As String
        On Error Resume Next
        Dim mc As ManagementClass = New ManagementClass("Win32_DiskDrive")

        For Each mo As ManagementObject In mc.GetInstances()
            Return mo("Signature").ToString()
        Next mo
    End Function
    ''' <summary>
    ''' Same walk as getHardDriveSerial, using the Model property.
    ''' </summary>
    Friend Function getHardDriveModel() As String
        On Error Resume Next
        Dim mc As ManagementClass = New ManagementClass("Win32_DiskDrive")

        For Each mo As ManagementObject In mc.GetInstances()
            Return mo("Model").ToString()
        Next mo
    End Function
    ''' <summary>
    ''' strVolume is a drive id such as "C:", quoted into a WMI object path. An unknown drive or a
    ''' null serial throws, and the result is then "NOVOLUMESERIAL".
    ''' </summary>
    Friend Function getVolumeSerial(strVolume As String) As String
        Dim wmi As ManagementObject
        Dim strVolSerial As String
        Try
            wmi = New ManagementObject("Win32_LogicalDisk.DeviceID=""" & strVolume & """")
            strVolSerial = wmi.Properties("Volumeserialnumber").Value.ToString()
        Catch ex As Exception
            strVolSerial = "NOVOLUMESERIAL"
        End Try
        Return strVolSerial
    End Function
#End Region
#Region "Software"
#Region "Excel"
    ''' <summary>
    ''' The CurVer default value, for example "Excel.Application.16", is cut after its last dot to
    ''' "16". A missing key gives "NOEXCELVERSION".
    ''' </summary>
    Friend Function getExcelVersion() As String ' get version number of installed Microsoft Excel (main version number)
        On Error Resume Next
        Dim rkExcelVersion As Microsoft.Win32.RegistryKey
        rkExcelVersion = Registry.ClassesRoot.OpenSubKey("Excel.Application\CurVer", False)

        If Not rkExcelVersion Is Nothing Then
            Return rkExcelVersion.GetValue("").ToString.Substring(rkExcelVersion.GetValue("").ToString.LastIndexOf(".") + 1)
        Else
            Return "NOEXCELVERSION"
        End If
    End Function
    Friend Function getExcelInstallDrive(strExcelVersion As String) As String
        On Error Resume Next
        Dim rkExcelVersion As Microsoft.Win32.RegistryKey
        ' Keeps the untrimmed argument, because getExcelArchitecture does its own trimming.
        Dim strExcVersion As String = strExcelVersion
        strExcelVersion = strExcelVersion.Substring(strExcelVersion.LastIndexOf(".") + 1) + ".0"

        ' The Wow6432Node view holds the keys of 32-bit software on 64-bit Windows. It is used
        ' only when the OS is 64-bit and Excel is judged to be 32-bit.
        If getOSarchitecture() = 64 And getExcelArchitecture(strExcVersion) = 32 Then        '64
            rkExcelVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\" + strExcelVersion + "\Excel\InstallRoot", False)
        Else        '32 or 64
            rkExcelVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\" + strExcelVersion + "\Excel\InstallRoot", False)
        End If

        If Not rkExcelVersion Is Nothing Then
            ' The first two characters of Path are the drive, so "C:\Program Files\..." gives
            ' "C:".
            Return rkExcelVersion.GetValue("Path").ToString.Substring(0, 2)
        Else
            Return "NOINSTALLDRIVE"
        End If
    End Function
    ''' <summary>
    ''' Same key choice as getExcelInstallDrive but returns the full Path. If the key is missing,
    ''' the Return fails and the function gives Nothing.
    ''' </summary>
    Friend Function getExcelInstallPath(strExcelVersion As String) As String
        On Error Resume Next
        Dim rkExcelVersion As Microsoft.Win32.RegistryKey
        Dim strExcVersion As String = strExcelVersion
        strExcelVersion = strExcelVersion.Substring(strExcelVersion.LastIndexOf(".") + 1) + ".0"

        If getOSarchitecture() = 64 And getExcelArchitecture(strExcVersion) = 32 Then        '64
            rkExcelVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\" + strExcelVersion + "\Excel\InstallRoot", False)
        Else        '32 or 64
            rkExcelVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\" + strExcelVersion + "\Excel\InstallRoot", False)
        End If

        Return rkExcelVersion.GetValue("Path").ToString
    End Function
    ''' <summary>
    ''' Walks the subkeys under Registration and takes ProductID from the first subkey whose three
    ''' named values are all non-empty. If no subkey qualifies, the result is an empty string.
    ''' </summary>
    Friend Function getOfficeProductID(strExcelVersion As String) As String
        Dim pid As String = String.Empty
        Dim strExcVersion As String = strExcelVersion
        strExcelVersion = strExcelVersion.Substring(strExcelVersion.LastIndexOf(".") + 1) + ".0"

        Dim rkExcelVersion As Microsoft.Win32.RegistryKey
        If getOSarchitecture() = 64 And getExcelArchitecture(strExcVersion) = 32 Then        '64
            rkExcelVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\" + strExcelVersion + "\Registration", False)
        Else        '32 or 64
            rkExcelVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\" + strExcelVersion + "\Registration", False)
        End If

        Try
            ' If the Registration key is missing, rkExcelVersion is Nothing here, the call throws,
            ' and the outer Catch sets "NOOFFICEPID".
            Dim subKeys() As String = rkExcelVersion.GetSubKeyNames()

            For i As Integer = 0 To subKeys.Length - 1
                ' Closes the previously opened key before reopening. In the first pass this closes
                ' Registration itself, whose subkey names are already held in subKeys.
                rkExcelVersion.Close()
                If getOSarchitecture() = 64 And getExcelArchitecture(strExcVersion) = 32 Then        '64
                    rkExcelVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\" + strExcelVersion + "\Registration\" + subKeys(i), False)
                Else        '32 or 64
                    rkExcelVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\" + strExcelVersion + "\Registration\" + subKeys(i), False)
                End If

                Try
                    ' And does not short-circuit, so all three values are read. A missing value
                    ' makes ToString throw, and the inner Catch moves on to the next subkey.
                    If Not String.IsNullOrEmpty(rkExcelVersion.GetValue("ProductNameNonQualified").ToString()) And Not String.IsNullOrEmpty(rkExcelVersion.GetValue("ExcelNameVersion").ToString()) And Not String.IsNullOrEmpty(rkExcelVersion.GetValue("ProductID").ToString()) Then
                        pid = rkExcelVersion.GetValue("ProductID").ToString()
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            pid = "NOOFFICEPID"
        End Try

        Return pid
    End Function
#End Region
#Region "Windows"
    ''' <summary>
    ''' Keeps the SerialNumber of the last Win32_OperatingSystem instance. If the WMI query throws,
    ''' "NOWINPROID" or the value already read is returned.
    ''' </summary>
    Friend Function getWindowsProductID() As String
        Dim result = "NOWINPROID"
        Try
            Dim win32OS = New ManagementClass("Win32_OperatingSystem")
            For Each obj As ManagementObject In win32OS.GetInstances()
                result = obj("SerialNumber").ToString()
            Next
        Catch
            Return result
        End Try
        Return result
    End Function
    ''' <summary>
    ''' A missing key or ProductId value makes the Return fail, and the function then gives Nothing.
    ''' </summary>
    Friend Function getWindowsProductIDreg() As String
        On Error Resume Next
        Dim rkCurrentVersion As Microsoft.Win32.RegistryKey
        rkCurrentVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion", False)
        Return rkCurrentVersion.GetValue("ProductId").ToString
    End Function
    ''' <summary>
    ''' Returns the first character of the Version of the last OS instance, for example "6.1.7601"
    ''' gives "6".
    ''' </summary>
    Friend Function getOSinfo() As String
        On Error Resume Next
        Dim getOS As String = String.Empty
        Dim scope As New ManagementScope("\\.\root\cimv2")
        Dim searcher As New ManagementObjectSearcher(scope.Path.ToString(), "SELECT * FROM Win32_OperatingSystem")
        For Each WmiObject As ManagementObject In searcher.Get()
            getOS = WmiObject("caption").ToString + " (" + WmiObject("version").ToString + "), " + WmiObject("serialnumber").ToString + ", " + WmiObject("organization").ToString + ", " + WmiObject("registereduser").ToString
            getOS = WmiObject("version").ToString.Substring(0, 1)
        Next
        Return getOS
    End Function
    ''' <summary>
    ''' Returns SystemDrive, such as "C:", from the last OS instance, or an empty string if the
    ''' query yields none.
    ''' </summary>
    Friend Function getSystemDrive() As String
        On Error Resume Next
        Dim getDrive As String = String.Empty
        Dim scope As New ManagementScope("\\.\root\cimv2")
        Dim searcher As New ManagementObjectSearcher(scope.Path.ToString(), "SELECT * FROM Win32_OperatingSystem")
        For Each WmiObject As ManagementObject In searcher.Get()
            getDrive = WmiObject("SystemDrive").ToString
        Next
        Return getDrive
    End Function
#End Region
#Region ".NET Framework"
    ''' <summary>
    ''' True when the Install value under either the Client or the Full v4 key compares equal to 1.
    ''' The text is converted for a numeric comparison. If either key cannot be read, the expression
    ''' fails and the function returns the Boolean default, False.
    ''' </summary>
    Friend Function getFrameworkVersion() As Boolean
        On Error Resume Next
        Dim rkDotNetClientVersion As Microsoft.Win32.RegistryKey
        Dim rkDotNetFullVersion As Microsoft.Win32.RegistryKey
        ' == Client
        rkDotNetClientVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Client", False)
        ' == Full
        rkDotNetFullVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full", False)

        Return If(rkDotNetClientVersion.GetValue("Install").ToString = 1 Or rkDotNetFullVersion.GetValue("Install").ToString = 1, True, False)
    End Function
#End Region
#End Region
#Region "Hashing"
    ''' <summary>
    ''' An unrecognised sHashType leaves SHA-256 in place, and the match is case-sensitive, so "md5"
    ''' also hashes with SHA-256. The output is uppercase hex without dashes, for example 32
    ''' characters for MD5. Exceptions come back as their text instead of being thrown.
    ''' </summary>
    Friend Function myHasher(sDataToHash As String, bIsFile As Boolean, sHashType As String) As String
        Try
            Dim oHasher As HashAlgorithm = New SHA256Managed()

            Select Case sHashType
                Case "MD5"
                    oHasher = New MD5CryptoServiceProvider()
                Case "SHA1"
                    oHasher = New SHA1Managed()
                Case "SHA256"
                    oHasher = New SHA256Managed()
                Case "SHA384"
                    oHasher = New SHA384Managed()
                Case "SHA512"
                    oHasher = New SHA512Managed()
            End Select

            Dim sHashOut As String = String.Empty

            ' When hashing a file, the missing-file and locked-file cases return a message string
            ' in place of a hash. Exceptions raised by these checks are swallowed.
            If bIsFile Then 'hash the INPUT as a FILE
                'verify the file exists
                Try
                    If Not File.Exists(sDataToHash) Then Return "File not found. Unable to hash."
                    If isFileLocked(sDataToHash) Then Return "File in use. Unable to hash."
                Catch ex As Exception
                End Try

                Using oFileReader As StreamReader = New StreamReader(sDataToHash)
                    ' Hashes BaseStream directly, so the digest covers the raw file bytes and the
                    ' reader's text encoding plays no part.
                    sHashOut = BitConverter.ToString(oHasher.ComputeHash(oFileReader.BaseStream)).Replace("-", "")
                End Using
            Else 'hash the INPUT as a STRING
                ' ASCIIEncoding.UTF8 is the shared Encoding.UTF8, so the string is hashed as UTF-8
                ' bytes.
                sHashOut = BitConverter.ToString(oHasher.ComputeHash(System.Text.ASCIIEncoding.UTF8.GetBytes(sDataToHash))).Replace("-", "")
            End If

            Return sHashOut
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function
    ''' <summary>
    ''' Tries to open the file read-write with an exclusive lock through the VB file functions; any
    ''' failure to open counts as locked. For a missing file the result is Nothing, which converts
    ''' to False.
    ''' </summary>
    Private Function isFileLocked(sFileName As String) As Boolean
        If File.Exists(sFileName) Then
            Try
                Dim iFileNumber As Short = FreeFile()
                FileOpen(iFileNumber, sFileName, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                FileClose(iFileNumber)
                Return False
            Catch ex As Exception
                Return True
            End Try
        Else
            Return Nothing
        End If
    End Function
#End Region
    ''' <summary>
    ''' Returns five groups of five characters joined by dashes. The groups come from an MD5 of the
    ''' Excel version, a volume serial and a fixed suffix, so the ID stays the same while the Excel
    ''' version and that volume's serial do not change.
    ''' </summary>
    Friend Function generateMachineID() As String
        Dim strExcelVersion As String = getExcelVersion()
        Dim strExcelInstallDrive As String = getExcelInstallDrive(strExcelVersion)
        Dim volSerial As String = String.Empty
        'generate volSerial: (optimize by not checking if version is not found in registry
        If strExcelVersion <> "NOEXCELVERSION" Then
            volSerial = getVolumeSerial(strExcelInstallDrive)    ' use Excel Install Drive
        Else 'macro is not running from Excel
            ' SystemDirectory, such as "C:\Windows\system32", is cut to "C:".
            volSerial = getVolumeSerial(System.Environment.SystemDirectory.Substring(0, 2))    ' use systemDirectory Drive
        End If

        Dim hashInput As String = strExcelVersion + volSerial + "xCELLencrypt"
        Dim hash = myHasher(hashInput, False, "MD5")

        ' MD5 hex holds only 0-9 and A-F, so the filter leaves it intact. The first 25 of its 32
        ' characters are kept.
        Dim strReturnHash As String = Regex.Replace(hash, "[^A-za-z0-9]", "").Substring(0, 25).ToUpper
        ' Each insert shifts later positions, so 5, 11, 17 and 23 place a dash after every five
        ' characters. A 25-character string becomes 29 characters, as in
        ' "AAAAA-BBBBB-CCCCC-DDDDD-EEEEE".
        strReturnHash = strReturnHash.Insert(5, "-").Insert(11, "-").Insert(17, "-").Insert(23, "-")
        Return strReturnHash
    End Function
End Module
