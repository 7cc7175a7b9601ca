Imports System.ComponentModel
Imports System.IO
Imports System.Management
Imports System.Security.Cryptography
Imports App.Bootstrap
Imports App.Resources
Imports Microsoft.Win32
Imports Startup

Namespace Licensing
    Partial Friend Class DecryptingLicenseProvider
        Inherits LicenseProvider

        Friend Shared CachedLicenses As SortedList
        Friend Shared CachedResources As SortedList
        ''' <summary>
        ''' The modulus of the RSA public key that licences are signed for, supplied at build time.
        ''' </summary>
        Friend Shared LicenseBytes As Byte()
        Friend Shared CipherKey As Byte()
        Friend Shared CipherIV As Byte()
        Friend Shared LicenseText As String
        Friend Shared CurrentLicense As License
        Friend Shared OwnerName As String
        Friend Shared ProductCode As String
        Friend Shared CachedValue1 As String
        Friend Shared CachedValue1Read As Boolean
        Friend Shared CachedValue2 As String
        Friend Shared CachedValue2Read As Boolean
        Friend Shared CachedValue3 As String
        Friend Shared CachedValue3Read As Boolean
        Friend Shared CachedValue4 As String
        Friend Shared CachedValue4Read As Boolean
        Friend Shared CachedValue5 As String
        Friend Shared CachedValue5Read As Boolean
        Friend Shared CachedValue6 As String
        Friend Shared CachedValue6Read As Boolean
        ''' <summary>
        ''' The licence bytes that the last check read or the last save wrote.
        ''' </summary>
        Friend Shared gn As Object

        Friend Const RegistryPrefix As String = "ClipboardTool\"
        Friend Const StorageName As String = "ClipboardTool.dat"

        Friend Declare Function EnableWindow Lib "user32" (ByVal hWnd As IntPtr, ByVal bEnable As Boolean) As Boolean
        Friend Declare Function TerminateProcess Lib "kernel32" (ByVal hProcess As IntPtr, ByVal uExitCode As UInteger) As Boolean
        Friend Declare Function GetCurrentProcessHandle Lib "kernel32" Alias "GetCurrentProcess" () As IntPtr

        Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
            Return hw(context, type, instance, False, False, False, False, "", "", Nothing, allowExceptions)
        End Function

        ''' <summary>
        ''' The licence check of the start: False when it refuses the program.
        ''' </summary>
        Friend Shared Function IsLicensed() As Boolean
            Try
                Dim validator As New LicenseValidator()
                validator.ValidateLicense()
                Return True
            Catch ex As LicenseException
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Every licence call. An API call (api) saves the licence text or bytes (save), answers a
        ''' hardware ID in LicenseChecker.LastResult (info) or finds a licence file (check); any other
        ''' call is the full check, which answers the granted License or Nothing.
        ''' </summary>
        Friend Function hw(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal api As Boolean, ByVal save As Boolean, ByVal info As Boolean, ByVal check As Boolean, ByVal path As String, ByVal text As String, ByVal bytes As Byte(), ByVal allowExceptions As Boolean) As License
            If api AndAlso save Then
                If GetStringLength(text) > 0 Then
                    bytes = CType(GetEncodedBytes(GetAsciiEncoding(), text), Byte())
                End If
                File.WriteAllBytes(CStr(ik()), bytes)
                gn = bytes
                Return Nothing
            End If

            If api AndAlso info Then
                LicenseChecker.LastResult = PassThroughValue(If(GetStringLength(path) > 0, path, jk()))
                Return Nothing
            End If

            If api AndAlso check Then
                If GetStringLength(path) = 0 Then
                    path = CStr(ik())
                End If
                Return If(FileExists(path), New TrialLicense(type, path), Nothing)
            End If

            Dim host As LicenseHost = StateHolder.GetState()
            CurrentLicense = Nothing

            ' Hardware is checked before the signature.
            If hz() Then
                gn = File.ReadAllBytes(CStr(ik()))
                Dim validator As New LicenseKeyValidator()
                If Not ValidateFirstKey(validator, gn) Then
                    host.SetStatus(LicenseStatus.HardwareNotMatched)
                    LicenseChecker.CheckHardwareMismatch()
                ElseIf Not ValidateSecondKey(validator, LicenseBytes) Then
                    host.SetStatus(LicenseStatus.InvalidSignature)
                Else
                    host.SetStatus(LicenseStatus.Licensed)
                    CurrentLicense = New TrialLicense(type, OwnerName)
                End If
                Return CurrentLicense
            End If

            ' No licence file: the evaluation, refused once a limit is used up.
            Dim settings As New LicenseKeyValidator()
            Dim state As RsaCipher = CType(ij(), RsaCipher)
            host.SetDaysUsed(state.DaysUsed)
            host.SetRunCount(state.RunCount)
            If state.DaysUsed > settings.TrialDays OrElse state.RunCount >= settings.MaxRuns Then
                host.SetStatus(LicenseStatus.EvaluationExpired)
                LicenseChecker.CheckEvaluationExpired()
                Return Nothing
            End If

            host.SetStatus(LicenseStatus.EvaluationMode)
            Dim updater As New TrialUpdater(settings, state, type, CipherKey, CipherIV)
            updater.ExpiryTimer = New System.Threading.Timer(AddressOf updater.UpdateTrialState, Nothing, 3600000, 3600000)
            updater.UpdateTrialState(Nothing)
            Dim monitor As New TrialMonitor(settings, state, type, CipherKey, CipherIV)
            monitor.ExpiryTimer = updater.ExpiryTimer
            monitor.RecordUsage(Nothing)

            If host.GetStatus() = LicenseStatus.EvaluationMode Then
                CurrentLicense = New TrialLicense(type, "")
            End If
            Return CurrentLicense
        End Function

        ''' <summary>
        ''' The hardware ID of the selected components: a hash of their values, each read through
        ''' WMI once per process.
        ''' </summary>
        Friend Shared Function Resolve(ByVal mbVolume As Boolean, ByVal physycalMem As Boolean, ByVal hddid As Boolean, ByVal Memory As Boolean, ByVal cpuId As Boolean, ByVal macAddress As Boolean) As Object
            Dim text As Object = ""
            If mbVolume Then text = ConcatStrings(text, ReadComponent(CachedValue1, CachedValue1Read, "Win32_BaseBoard", "SerialNumber"))
            If physycalMem Then text = ConcatStrings(text, ReadComponent(CachedValue2, CachedValue2Read, "Win32_PhysicalMemory", "Capacity"))
            If hddid Then text = ConcatStrings(text, ReadComponent(CachedValue3, CachedValue3Read, "Win32_DiskDrive", "SerialNumber"))
            If Memory Then text = ConcatStrings(text, ReadComponent(CachedValue4, CachedValue4Read, "Win32_ComputerSystem", "TotalPhysicalMemory"))
            If cpuId Then text = ConcatStrings(text, ReadComponent(CachedValue5, CachedValue5Read, "Win32_Processor", "ProcessorId"))
            If macAddress Then text = ConcatStrings(text, ReadComponent(CachedValue6, CachedValue6Read, "Win32_NetworkAdapterConfiguration", "MACAddress"))
            Return jf(text)
        End Function

        Private Shared Function ReadComponent(ByRef value As String, ByRef read As Boolean, ByVal className As String, ByVal propertyName As String) As Object
            If Not read Then
                value = CStr(je(className, propertyName))
                read = True
            End If
            Return jd(className, value)
        End Function

        ''' <summary>
        ''' The first value of the property that an instance of the WMI class has, or "".
        ''' </summary>
        Friend Shared Function je(ByVal className As Object, ByVal propertyName As Object) As Object
            Dim instances As Object = GetManagementEnumerator(GetManagementInstances(New ManagementClass(CStr(className))))
            While MoveToNextManagementObject(instances)
                Dim value As Object = GetPropertyValue(GetPropertyDataByName(GetManagementProperties(GetCurrentManagementObject(instances)), propertyName))
                If value IsNot Nothing AndAlso CStr(value).Trim() <> "" Then
                    Return CStr(value).Trim()
                End If
            End While
            Return ""
        End Function

        ''' <summary>
        ''' One component's part of the text that the hardware ID is made from.
        ''' </summary>
        Friend Shared Function jd(ByVal component As Object, ByVal value As Object) As Object
            Return ConcatFourStrings(component, "=", value, ";")
        End Function

        ''' <summary>
        ''' The hardware ID made from the components' text: its SHA1 hash in hex.
        ''' </summary>
        Friend Shared Function jf(ByVal text As Object) As Object
            Return BitConverter.ToString(CType(ComputeHashBytes(CreateHashAlgorithm("SHA1"), GetEncodedBytes(GetUnicodeEncoding(), text)), Byte()))
        End Function

        ''' <summary>
        ''' The hardware ID of the default selection: board, processor and network adapter.
        ''' </summary>
        Friend Shared Function jk() As Object
            Return Resolve(True, False, False, False, True, True)
        End Function

        Friend Shared Function Identity(ByVal value As Object) As Object
            Return value
        End Function

        ''' <summary>
        ''' The default place of the licence file: beside the program's assembly, named after it.
        ''' </summary>
        Friend Shared Function ik() As Object
            Return Path.ChangeExtension(CStr(ForwardEs(GetExecutingAssembly())), ".license")
        End Function

        Friend Shared Function hz() As Boolean
            Return FileExists(ik())
        End Function

        ''' <summary>
        ''' The evaluation state read back from the stores that TrialUpdater and TrialMonitor write;
        ''' the most used one wins, and a store that does not decrypt is passed over. A new state
        ''' starts today.
        ''' </summary>
        Friend Shared Function ij() As Object
            Dim texts As New ArrayList()
            Dim baseKey As RegistryKey = If(IsMachineWide(), Registry.LocalMachine, Registry.CurrentUser)
            For Each ids As Integer() In {New Integer() {1220, 1224}, New Integer() {1228, 1232}}
                Dim trialKey As Object = OpenRegistrySubKey(baseKey, ConcatStrings(TrialResources.RegistryRoot, ConcatStrings(RegistryPrefix, NativeHelpers.GetString(ids(0)))), False)
                If trialKey IsNot Nothing Then
                    AddToArrayList(texts, GetRegistryValue(trialKey, NativeHelpers.GetString(ids(1))))
                    CloseRegistryKey(trialKey)
                End If
            Next
            AddToArrayList(texts, im(GetDirectoryOfPath(ForwardEs(GetExecutingAssembly())), StorageName))
            AddToArrayList(texts, im(GetSpecialFolderPath(Environment.SpecialFolder.CommonApplicationData), StorageName))

            Dim best As RsaCipher = Nothing
            For Each text As Object In texts
                Dim state As RsaCipher = CType(iq(text), RsaCipher)
                If state IsNot Nothing AndAlso (best Is Nothing OrElse state.DaysUsed + state.RunCount > best.DaysUsed + best.RunCount) Then
                    best = state
                End If
            Next
            If best Is Nothing Then
                best = New RsaCipher()
                best.LastCheckDate = GetCurrentDateTime().Date
            End If
            Return best
        End Function

        ''' <summary>
        ''' The text of the store file in the folder, or Nothing when there is none.
        ''' </summary>
        Friend Shared Function im(ByVal directoryName As Object, ByVal fileName As Object) As Object
            Dim filePath As Object = ConcatStrings(directoryName, ConcatStrings(TrialResources.PathSeparator, fileName))
            If Not FileExists(filePath) Then
                Return Nothing
            End If
            Return DecodeBytes(GetUnicodeEncoding(), File.ReadAllBytes(CStr(filePath)))
        End Function

        ''' <summary>
        ''' The evaluation state that the stored text holds, or Nothing when it does not decrypt.
        ''' </summary>
        Friend Shared Function iq(ByVal text As Object) As Object
            Try
                Dim fields As String() = CType(SplitByChars(DecryptString(text), New Char() {";"c}), String())
                Dim state As New RsaCipher()
                state.DaysUsed = CInt(fields(0))
                state.LastCheckDate = New DateTime(CLng(fields(1)))
                state.RunCount = CInt(fields(2))
                Return state
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Opens Base64 text encrypted with CipherKey and CipherIV: the licence and the
        ''' evaluation state.
        ''' </summary>
        Friend Shared Function DecryptString(ByVal value As Object) As Object
            Dim memory As New MemoryStream()
            Dim crypto As New CryptoStream(memory, CType(CreateSymmetricDecryptor(Rijndael.Create(), CipherKey, CipherIV), ICryptoTransform), CryptoStreamMode.Write)
            Dim data As Byte() = CType(DecodeBase64(value), Byte())
            WriteStreamBytes(crypto, data, 0, data.Length)
            FlushCryptoBlock(crypto)
            Return DecodeBytes(GetUnicodeEncoding(), GetMemoryStreamBytes(memory))
        End Function

        ''' <summary>
        ''' Writes the text as the named file in the folder and answers the bytes written.
        ''' </summary>
        Friend Shared Function WriteStorageFile(ByVal directoryName As Object, ByVal fileName As Object, ByVal text As Object) As UInteger
            Dim data As Byte() = CType(GetEncodedBytes(GetUnicodeEncoding(), text), Byte())
            File.WriteAllBytes(CStr(ConcatStrings(directoryName, ConcatStrings(TrialResources.PathSeparator, fileName))), data)
            Return CUInt(data.Length)
        End Function

        Friend Shared Function IsMachineWide() As Boolean
            Return False
        End Function

        Friend Shared Sub ShowMessage(ByVal message As Object)
            ShowMessageBox(message)
        End Sub

        Partial Private Class TrialUpdater
            Public Sub New(ByVal settingsValue As LicenseKeyValidator, ByVal stateValue As RsaCipher, ByVal typeValue As Type, ByVal keyBytes() As Byte, ByVal ivBytes() As Byte)
                InitializeRuntime()
                RegisterInstance(Me)
                Me.Settings = settingsValue
                Me.State = stateValue
                Me.OwnerType = typeValue
                Me.Key = keyBytes
                Me.Iv = ivBytes
                Me.Usage = New UsageCounters()
            End Sub
        End Class

        Friend Class UsageCounters
            Friend ExpiredChecks As Integer
        End Class

        ''' <summary>
        ''' Ends the process (exit code 1) on each tick of the timer started when the evaluation
        ''' expires.
        ''' </summary>
        Friend Class ExpiryCallback
            Friend Shared ActiveTimer As System.Threading.Timer

            Friend Sub OnTick(ByVal state As Object)
                TerminateProcess(GetCurrentProcessHandle(), 1)
            End Sub
        End Class

        Friend Class CompletedEventArgs
            Inherits EventArgs
        End Class
    End Class
End Namespace
