Imports System.Security.Cryptography
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts and ends with no licence file and no evaluation state in any store.
''' </summary>
Public MustInherit Class StoresTest
    Implements IDisposable

    Friend Shared ReadOnly ProgramFolder As String = Path.GetDirectoryName(GetType(DecryptingLicenseProvider).Assembly.Location)
    Friend Shared ReadOnly LicenseFile As String = Path.Combine(ProgramFolder, "App.license")
    Friend Shared ReadOnly StoreFiles As String() = {Path.Combine(ProgramFolder, DecryptingLicenseProvider.StorageName), Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), DecryptingLicenseProvider.StorageName)}
    Friend Const DaysKey As String = "Software\ClipboardTool\1220"
    Friend Const RunsKey As String = "Software\ClipboardTool\1228"

    Protected Sub New()
        Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree("Software\ClipboardTool", False)
        For Each name As String In StoreFiles.Concat({LicenseFile})
            File.Delete(name)
        Next
    End Sub

    Friend Shared Function Status() As LicenseStatus
        Return StateHolder.GetState().GetStatus()
    End Function

    Friend Shared Function NewState(ByVal daysUsed As Integer, ByVal lastCheck As DateTime, ByVal runs As Integer) As RsaCipher
        Return New RsaCipher() With {.DaysUsed = daysUsed, .LastCheckDate = lastCheck, .RunCount = runs}
    End Function

    ''' <summary>
    ''' The encrypted state, as the evaluation writes it, in the registry and both files.
    ''' </summary>
    Friend Shared Sub StoreEverywhere(ByVal state As RsaCipher)
        Dim text As String = state.Encrypt(DecryptingLicenseProvider.CipherKey, DecryptingLicenseProvider.CipherIV)
        Registry.CurrentUser.CreateSubKey(RunsKey).SetValue("1232", text)
        For Each name As String In StoreFiles
            File.WriteAllBytes(name, Encoding.Unicode.GetBytes(text))
        Next
    End Sub

    ''' <summary>
    ''' The texts that the stores hold: the registry's runs value, then both files.
    ''' </summary>
    Friend Shared Function StoredTexts() As String()
        Return {CStr(Registry.CurrentUser.OpenSubKey(RunsKey).GetValue("1232"))}.Concat(StoreFiles.Select(Function(name) Encoding.Unicode.GetString(File.ReadAllBytes(name)))).ToArray()
    End Function

    ''' <summary>
    ''' A licence file of the format that the check reads, with a signature of random bytes.
    ''' </summary>
    Friend Shared Sub WriteLicense(ByVal holder As String, ByVal hardwareId As String)
        Dim memory As New MemoryStream()
        Dim crypto As New CryptoStream(memory, Rijndael.Create().CreateEncryptor(DecryptingLicenseProvider.CipherKey, DecryptingLicenseProvider.CipherIV), CryptoStreamMode.Write)
        Dim data As Byte() = Encoding.Unicode.GetBytes(holder & vbLf & hardwareId & vbLf & Convert.ToBase64String(New Byte(127) {}))
        crypto.Write(data, 0, data.Length)
        crypto.FlushFinalBlock()
        File.WriteAllText(LicenseFile, Convert.ToBase64String(memory.ToArray()))
    End Sub

    ''' <summary>
    ''' The provider's TrialUpdater or TrialMonitor, made as the check makes it, with its timer.
    ''' </summary>
    Friend Shared Function NewTrial(ByVal name As String, ByVal settings As LicenseKeyValidator, ByVal state As RsaCipher) As Object
        Dim trial As Object = Activator.CreateInstance(GetType(DecryptingLicenseProvider).GetNestedType(name, BindingFlags.NonPublic), settings, state, GetType(DecryptingLicenseProvider), DecryptingLicenseProvider.CipherKey, DecryptingLicenseProvider.CipherIV)
        SetField(trial, "ExpiryTimer", New Threading.Timer(Sub(unused) Return, Nothing, -1, -1))
        Return trial
    End Function

    Friend Shared Sub SetField(ByVal trial As Object, ByVal name As String, ByVal value As Object)
        trial.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(trial, value)
    End Sub

    Friend Shared Sub Run(ByVal trial As Object, ByVal methodName As String)
        trial.GetType().GetMethod(methodName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(trial, New Object() {Nothing})
    End Sub

    ''' <summary>
    ''' Runs the action, closing each message box that it shows; answers their texts.
    ''' </summary>
    Friend Shared Function MessagesOf(ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim timer As New Timer() With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       texts.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                                       box.Close()
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Return texts
    End Function
End Class
