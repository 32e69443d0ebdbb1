' Stand-in for .NET's Regasm.exe (COM registration tool), as the installer calls it:
'   Regasm.exe /SILENT /NOLOGO /CODEBASE "<path>\xCELLencrypt.dll"
'   Regasm.exe /SILENT /NOLOGO /unregister "<path>\xCELLencrypt.dll"
' Writes or removes the HKEY_CLASSES_ROOT entries for each COM-visible class of the assembly.
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text

Module Regasm

    Function Main(ByVal args() As String) As Integer
        Dim sFile As String = Nothing
        Dim bUnregister As Boolean = False
        Dim bCodeBase As Boolean = False
        For Each a As String In args
            Select Case a.ToLower
                Case "/unregister" : bUnregister = True
                Case "/codebase" : bCodeBase = True
                Case "/silent", "/nologo"
                Case Else : sFile = a
            End Select
        Next
        Try
            If sFile Is Nothing Then Throw New ArgumentException("No assembly given.")
            If Path.DirectorySeparatorChar <> "\"c Then sFile = sFile.Replace("\", "/")
            sFile = Path.GetFullPath(sFile)
            Dim asm As Assembly = Assembly.LoadFrom(sFile)
            Dim iCount As Integer = 0
            For Each t As Type In asm.GetTypes()
                If Not t.IsClass OrElse t.IsAbstract OrElse Not IsComVisible(t) Then Continue For
                If t.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For
                Dim sProgId As String = Marshal.GenerateProgIdForType(t)
                Dim sClsid As String = GetClsid(t).ToString("B").ToUpper
                If bUnregister Then
                    Registry.ClassesRoot.DeleteSubKeyTree(sProgId, False)
                    Registry.ClassesRoot.DeleteSubKeyTree("CLSID\" & sClsid, False)
                    Console.WriteLine("Unregistered " & t.FullName & " (" & sProgId & " " & sClsid & ")")
                Else
                    Register(t, sProgId, sClsid, bCodeBase)
                    Console.WriteLine("Registered " & t.FullName & " (" & sProgId & " " & sClsid & ")")
                End If
                iCount += 1
            Next
            If iCount = 0 Then Console.WriteLine("No COM-visible classes found in " & sFile)
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine("Regasm error: " & sFile & ": " & ex.GetType().Name & ": " & ex.Message)
            Return 100
        End Try
    End Function

    Private Sub Register(ByVal t As Type, ByVal sProgId As String, ByVal sClsid As String, ByVal bCodeBase As Boolean)
        Using k As RegistryKey = Registry.ClassesRoot.CreateSubKey(sProgId)
            k.SetValue("", sProgId)
            k.CreateSubKey("CLSID").SetValue("", sClsid)
        End Using
        Using k As RegistryKey = Registry.ClassesRoot.CreateSubKey("CLSID\" & sClsid)
            k.SetValue("", sProgId)
            k.CreateSubKey("ProgId").SetValue("", sProgId)
            Dim s As RegistryKey = k.CreateSubKey("InprocServer32")
            s.SetValue("", "mscoree.dll")
            s.SetValue("ThreadingModel", "Both")
            s.SetValue("Class", t.FullName)
            s.SetValue("Assembly", t.Assembly.FullName)
            s.SetValue("RuntimeVersion", t.Assembly.ImageRuntimeVersion)
            If bCodeBase Then s.SetValue("CodeBase", t.Assembly.CodeBase)
            s.Close()
        End Using
    End Sub

    ' Marshal.IsTypeVisibleFromCom is not implemented under Mono: then decide from ComVisibleAttribute
    ' on the type, else on its assembly (visible when neither says otherwise).
    Private Function IsComVisible(ByVal t As Type) As Boolean
        Try
            Return Marshal.IsTypeVisibleFromCom(t)
        Catch ex As NotImplementedException
            If Not t.IsVisible OrElse t.IsGenericType Then Return False
            Dim a() As Object = t.GetCustomAttributes(GetType(ComVisibleAttribute), False)
            If a.Length = 0 Then a = t.Assembly.GetCustomAttributes(GetType(ComVisibleAttribute), False)
            Return a.Length = 0 OrElse CType(a(0), ComVisibleAttribute).Value
        End Try
    End Function

    ' The GuidAttribute, else a GUID generated from the type. Mono's GenerateGuidForType gives an empty
    ' GUID for a type without GuidAttribute: then hash the type and assembly names (stable per type).
    Private Function GetClsid(ByVal t As Type) As Guid
        Dim g As Guid = Marshal.GenerateGuidForType(t)
        If g = Guid.Empty Then
            Using md5 As MD5 = MD5.Create()
                g = New Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(t.FullName & "," & t.Assembly.GetName().Name)))
            End Using
        End If
        Return g
    End Function

End Module
