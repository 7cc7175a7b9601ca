Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports App.Bootstrap
Imports App.Resources
Imports Microsoft.Win32
Imports Resolver
Imports Startup

Namespace Licensing
    Partial Friend Class DecryptingLicenseProvider
        Inherits LicenseProvider

        Partial Private Class TrialUpdater
            Friend ExpiryTimer As Object
            Private Settings As Object
            Private State As Object
            Friend Threshold As Integer
            Friend UsageCount As Integer
            Friend Usage As Object
            Private OwnerType As Type
            Private Key As Object
            Private Iv As Object

            Friend Sub UpdateTrialState(ByVal timerState As Object)
                Dim previousDays As Integer = CType(Me.State, RsaCipher).DaysUsed
                Dim current As Object = Me.State
                ' Adds the absolute whole-day gap since LastCheckDate, so a clock set backwards
                ' still adds days. For example, last check on the 10th and now on the 7th adds 3.
                ' TimeSpan.Days truncates, so a gap of 23 hours adds 0.
                CType(current, RsaCipher).DaysUsed = CType(current, RsaCipher).DaysUsed + AbsoluteValue(GetCurrentTime().Subtract(CType(Me.State, RsaCipher).LastCheckDate).Days)

                ' Saving and the host update run only when the day count changed, so repeated
                ' checks on the same day write nothing.
                If previousDays <> CType(Me.State, RsaCipher).DaysUsed Then
                    ' LastCheckDate is stored at midnight, so any time on a later calendar day
                    ' gives a gap of at least one day. For example, a check at 00:30 the next day
                    ' gives 1 day 0.5 h, which counts as 1.
                    Dim today As New DateTime(GetCurrentTime().Year, GetCurrentTime().Month, GetCurrentTime().Day)
                    CType(Me.State, RsaCipher).LastCheckDate = today

                    ' The host receives the new day count before any of the three stores is
                    ' written, so it is updated even if every write fails.
                    SetCount(GetHost(), CType(Me.State, RsaCipher).DaysUsed)

                    Try
                        Dim rootPath As String = CStr(TrialResources.RegistryRoot)
                        Dim keyName As String = CStr(JoinStrings(DecryptingLicenseProvider.RegistryPrefix, NativeHelpers.GetString(1220)))
                        Dim baseKey As RegistryKey = Registry.CurrentUser

                        ' The hive is chosen by IsMachineWide on each open, so the key read,
                        ' created and written is always under the same hive.
                        If UseLocalMachine() Then
                            baseKey = Registry.LocalMachine
                        End If

                        ' The key is opened read-only first only to see whether it exists; a
                        ' missing key is created, then the key is reopened writable for the write.
                        Dim trialKey As RegistryKey = CType(OpenRegistryKey(baseKey, JoinStrings(rootPath, keyName), False), RegistryKey)

                        If trialKey Is Nothing Then
                            baseKey = Registry.CurrentUser

                            If UseLocalMachine() Then
                                baseKey = Registry.LocalMachine
                            End If

                            trialKey = CType(CreateRegistryKey(baseKey, JoinStrings(rootPath, keyName)), RegistryKey)
                        End If

                        baseKey = Registry.CurrentUser

                        If UseLocalMachine() Then
                            baseKey = Registry.LocalMachine
                        End If

                        trialKey = CType(OpenRegistryKey(baseKey, JoinStrings(rootPath, keyName), True), RegistryKey)

                        If trialKey IsNot Nothing Then
                            ' The same encrypted state goes to the registry, the storage file
                            ' beside the assembly and the common application data file. Each store
                            ' has its own Try, so one failed store does not stop the others, and
                            ' failures are silent.
                            WriteRegistryValue(trialKey, NativeHelpers.GetString(1224), EncryptValue(Me.State, Me.Key, Me.Iv))
                            CloseRegistryKey(trialKey)
                        End If
                    Catch
                    End Try

                    Try
                        ' The write beside the assembly needs a non-empty location that exists as
                        ' a file; otherwise only the other two stores are written.
                        If GetStringLength(GetAssemblyName(Me.OwnerType.Assembly).ToString()) > 0 AndAlso FileExists(GetAssemblyName(Me.OwnerType.Assembly).ToString()) Then
                            InvokeNativeCall(GetDirectoryPath(GetAssemblyName(Me.OwnerType.Assembly).ToString()), DecryptingLicenseProvider.StorageName, EncryptValue(Me.State, Me.Key, Me.Iv))
                        End If
                    Catch
                    End Try

                    Try
                        ' FileMode.Create replaces any existing file, so the file holds only the
                        ' latest state.
                        Dim trialFile As New FileStream(CStr(JoinPathParts(GetSpecialFolderPath(Environment.SpecialFolder.CommonApplicationData), TrialResources.PathSeparator, DecryptingLicenseProvider.StorageName)), FileMode.Create, FileAccess.ReadWrite)
                        ' Encoding.Unicode stores the encrypted text as UTF-16 without a byte
                        ' order mark, since GetBytes emits no preamble.
                        Dim data() As Byte = CType(EncodeText(GetUnicodeEncoding(), EncryptValue(Me.State, Me.Key, Me.Iv)), Byte())

                        WriteBytes(trialFile, data, 0, data.Length)

                        CloseStream(trialFile)
                    Catch
                    End Try
                End If

                ' The comparison is strict, so with TrialDays = 30 day 30 still passes and day 31
                ' expires.
                If CType(Me.State, RsaCipher).DaysUsed > CType(Me.Settings, LicenseKeyValidator).TrialDays Then
                    Dim counters As Object = Me.Usage
                    ' ExpiredChecks and UsageCount rise on every check made after expiry, whether
                    ' or not the expiry action below runs.
                    CType(counters, UsageCounters).ExpiredChecks = CType(counters, UsageCounters).ExpiredChecks + 1
                    Me.UsageCount += 1

                    ' With ExactThreshold, the expiry action runs only on the check where
                    ' UsageCount equals Threshold. For example, Threshold = 3 acts on the third
                    ' expired check only. Without it, the action runs whenever UsageCount is
                    ' positive, which holds after the increment unless it started negative.
                    If (CType(Me.Settings, LicenseKeyValidator).ExactThreshold AndAlso Me.Threshold = Me.UsageCount) OrElse (Not CType(Me.Settings, LicenseKeyValidator).ExactThreshold AndAlso Me.UsageCount > 0) Then
                        Try
                            ' The status is set before saving, so GetEvaluationStatus returns
                            ' EvaluationExpired for the save. Sources other than HDD and
                            ' ExternalAssembly keep it in memory only.
                            ApplyStatus(GetHost(), LicenseStatus.EvaluationExpired)

                            If GetStorageKind(GetHost()) = LicenseSource.HDD Then
                                PersistStatus(GetHost(), GetEvaluationStatus(GetHost()))
                            End If

                            If GetStorageKind(GetHost()) = LicenseSource.ExternalAssembly Then
                                PersistAlternate(GetHost(), GetEvaluationStatus(GetHost()))
                            End If

                            ' The periodic timer is disposed so this check does not tick again
                            ' after expiry.
                            DisposeTimer(Me.ExpiryTimer)

                            If CType(Me.Settings, LicenseKeyValidator).ShowDaysMessage Then
                                ' On this path DaysUsed already exceeds TrialDays, so the
                                ' difference is negative and the clamp shows 0. For example, 30 -
                                ' 32 = -2 becomes 0.
                                Dim daysLeft As Integer = CType(Me.Settings, LicenseKeyValidator).TrialDays - CType(Me.State, RsaCipher).DaysUsed

                                If daysLeft < 0 Then
                                    daysLeft = 0
                                End If

                                Dim message As String = CStr(CType(Me.Settings, LicenseKeyValidator).DaysMessage)
                                message = CStr(ReplaceToken(message, TrialResources.DaysUsedToken, CType(Me.State, RsaCipher).DaysUsed.ToString()))
                                message = CStr(ReplaceToken(message, TrialResources.TrialDaysToken, CType(Me.Settings, LicenseKeyValidator).TrialDays.ToString()))
                                message = CStr(ReplaceToken(message, TrialResources.DaysLeftToken, daysLeft.ToString()))

                                If CType(Me.Settings, LicenseKeyValidator).TerminateOnExpiry Then
                                    ' The first tick comes 90 s after creation and then every 30
                                    ' s. The timer starts before the message is displayed, and the
                                    ' shared ActiveTimer field keeps a reference so it is not
                                    ' garbage collected.
                                    ExpiryCallback.ActiveTimer = New System.Threading.Timer(AddressOf New ExpiryCallback().OnTick, Nothing, 90000, 30000)

                                    Try
                                        ' Disabling the main window blocks input to it.
                                        ' MainWindowHandle is IntPtr.Zero when the process has no
                                        ' main window, and any error here is ignored.
                                        DecryptingLicenseProvider.EnableWindow(GetMainWindowHandle(GetCurrentProcessInfo()), False)
                                    Catch
                                    End Try
                                End If

                                DisplayTrialMessage(message)
                            End If

                            ' Termination does not depend on ShowDaysMessage, so it also happens
                            ' when no message is shown.
                            If CType(Me.Settings, LicenseKeyValidator).TerminateOnExpiry Then
                                Try
                                    ' The process ends with exit code 1.
                                    DecryptingLicenseProvider.TerminateProcess(DecryptingLicenseProvider.GetCurrentProcessHandle(), 1)
                                Catch
                                End Try
                                Return
                            End If
                        Catch
                        End Try
                    End If
                End If
            End Sub

            Friend Shared Sub InitializeRuntime()
                Bootstrapper.WarmUp()
            End Sub

            Friend Shared Function GetCurrentTime() As DateTime
                ' Local time is used, so clock and time zone changes feed directly into the day
                ' count.
                Return DateTime.Now
            End Function

            Friend Shared Function AbsoluteValue(ByVal number As Integer) As Integer
                Return Math.Abs(number)
            End Function

            Friend Shared Function GetHost() As Object
                Return StateHolder.GetState()
            End Function

            Friend Shared Sub SetCount(ByVal host As Object, ByVal count As Integer)
                ' In this class the shared count is the number of days used; TrialMonitor passes
                ' the run count through its own SetCount.
                CType(host, LicenseHost).SetDaysUsed(count)
            End Sub

            Friend Shared Function JoinStrings(ByVal first As Object, ByVal second As Object) As Object
                Return String.Concat(CStr(first), CStr(second))
            End Function

            Friend Shared Function UseLocalMachine() As Boolean
                Return DecryptingLicenseProvider.IsMachineWide()
            End Function

            Friend Shared Function OpenRegistryKey(ByVal baseKey As Object, ByVal subKeyName As Object, ByVal writable As Boolean) As Object
                Return CType(baseKey, RegistryKey).OpenSubKey(CStr(subKeyName), writable)
            End Function

            Friend Shared Function CreateRegistryKey(ByVal baseKey As Object, ByVal subKeyName As Object) As Object
                Return CType(baseKey, RegistryKey).CreateSubKey(CStr(subKeyName))
            End Function

            Friend Shared Function EncryptValue(ByVal cipher As Object, ByVal keyBytes As Object, ByVal ivBytes As Object) As Object
                Return CType(cipher, RsaCipher).Encrypt(CType(keyBytes, Byte()), CType(ivBytes, Byte()))
            End Function

            Friend Shared Sub WriteRegistryValue(ByVal targetKey As Object, ByVal valueName As Object, ByVal value As Object)
                CType(targetKey, RegistryKey).SetValue(CStr(valueName), value)
            End Sub

            Friend Shared Sub CloseRegistryKey(ByVal targetKey As Object)
                CType(targetKey, RegistryKey).Close()
            End Sub

            Friend Shared Function GetAssemblyName(ByVal target As Object) As Object
                Return NativeHelpers.GetLocationText(target)
            End Function

            Friend Shared Function GetStringLength(ByVal text As Object) As Integer
                Return CStr(text).Length
            End Function

            Friend Shared Function FileExists(ByVal filePath As Object) As Boolean
                Return File.Exists(CStr(filePath))
            End Function

            Friend Shared Function GetDirectoryPath(ByVal filePath As Object) As Object
                Return Path.GetDirectoryName(CStr(filePath))
            End Function

            ''' <summary>
            ''' The UInteger result of WriteStorageFile is returned here, but both callers ignore
            ''' it.
            ''' </summary>
            Friend Shared Function InvokeNativeCall(ByVal first As Object, ByVal second As Object, ByVal third As Object) As UInteger
                Return DecryptingLicenseProvider.WriteStorageFile(first, second, third)
            End Function

            Friend Shared Function GetSpecialFolderPath(ByVal folder As Environment.SpecialFolder) As Object
                Return Environment.GetFolderPath(folder)
            End Function

            Friend Shared Function JoinPathParts(ByVal first As Object, ByVal second As Object, ByVal third As Object) As Object
                Return String.Concat(CStr(first), CStr(second), CStr(third))
            End Function

            Friend Shared Function GetUnicodeEncoding() As Object
                Return System.Text.Encoding.Unicode
            End Function

            Friend Shared Function EncodeText(ByVal textEncoding As Object, ByVal text As Object) As Object
                Return CType(textEncoding, System.Text.Encoding).GetBytes(CStr(text))
            End Function

            Friend Shared Sub WriteBytes(ByVal target As Object, ByVal buffer As Object, ByVal offset As Integer, ByVal count As Integer)
                CType(target, Stream).Write(CType(buffer, Byte()), offset, count)
            End Sub

            Friend Shared Sub CloseStream(ByVal target As Object)
                CType(target, Stream).Close()
            End Sub

            Friend Shared Sub ApplyStatus(ByVal host As Object, ByVal status As LicenseStatus)
                CType(host, LicenseHost).SetStatus(status)
            End Sub

            Friend Shared Function GetStorageKind(ByVal host As Object) As LicenseSource
                Return CType(host, LicenseHost).GetSource()
            End Function

            Friend Shared Function GetEvaluationStatus(ByVal host As Object) As LicenseStatus
                Return CType(host, LicenseHost).GetStatus()
            End Function

            Friend Shared Sub PersistStatus(ByVal host As Object, ByVal status As LicenseStatus)
                CType(host, LicenseHost).PersistToDisk(status)
            End Sub

            Friend Shared Sub PersistAlternate(ByVal host As Object, ByVal status As LicenseStatus)
                CType(host, LicenseHost).PersistToAssembly(status)
            End Sub

            Friend Shared Sub DisposeTimer(ByVal target As Object)
                CType(target, System.Threading.Timer).Dispose()
            End Sub

            Friend Shared Function ReplaceToken(ByVal text As Object, ByVal oldValue As Object, ByVal newValue As Object) As Object
                Return CStr(text).Replace(CStr(oldValue), CStr(newValue))
            End Function

            Friend Shared Function GetCurrentProcessInfo() As Object
                Return Process.GetCurrentProcess()
            End Function

            Friend Shared Function GetMainWindowHandle(ByVal target As Object) As IntPtr
                Return CType(target, Process).MainWindowHandle
            End Function

            Friend Shared Sub DisplayTrialMessage(ByVal message As Object)
                DecryptingLicenseProvider.ShowMessage(message)
            End Sub
        End Class

        Partial Private Class TrialMonitor
            ''' <summary>
            ''' Disposed once the run limit is reached.
            ''' </summary>
            Friend ExpiryTimer As Object
            Private Settings As Object
            Private State As Object
            Private OwnerType As Type
            Private Key As Object
            Private Iv As Object

            Public Sub New(ByVal settingsValue As LicenseKeyValidator, ByVal stateValue As RsaCipher, ByVal typeValue As Type, ByVal keyBytes() As Byte, ByVal ivBytes() As Byte)
                InitializeRuntime()
                ' Key and Iv are empty arrays rather than Nothing during registration. Settings
                ' and State are still Nothing at that point.
                Me.Key = New Byte(-1) {}
                Me.Iv = New Byte(-1) {}
                RegisterInstance(Me)
                Me.Settings = settingsValue
                Me.State = stateValue
                Me.OwnerType = typeValue
                Me.Key = keyBytes
                Me.Iv = ivBytes
            End Sub

            ''' <summary>
            ''' Counts one run per call and saves the state on every call, unlike the day check,
            ''' which saves only on change.
            ''' </summary>
            Friend Sub RecordUsage(ByVal timerState As Object)
                Dim current As Object = Me.State
                CType(current, RsaCipher).RunCount = CType(current, RsaCipher).RunCount + 1

                ' The host receives the run count before any store is written.
                SetCount(GetHost(), CType(Me.State, RsaCipher).RunCount)

                Try
                    Dim rootPath As String = CStr(TrialResources.RegistryRoot)
                    Dim keyName As String = CStr(JoinStrings(DecryptingLicenseProvider.RegistryPrefix, NativeHelpers.GetString(1228)))
                    Dim baseKey As RegistryKey = Registry.CurrentUser

                    If UseLocalMachine() Then
                        baseKey = Registry.LocalMachine
                    End If

                    Dim trialKey As RegistryKey = CType(OpenRegistryKey(baseKey, JoinStrings(rootPath, keyName), False), RegistryKey)

                    If trialKey Is Nothing Then
                        baseKey = Registry.CurrentUser

                        If UseLocalMachine() Then
                            baseKey = Registry.LocalMachine
                        End If

                        trialKey = CType(CreateRegistryKey(baseKey, JoinStrings(rootPath, keyName)), RegistryKey)
                    End If

                    baseKey = Registry.CurrentUser

                    If UseLocalMachine() Then
                        baseKey = Registry.LocalMachine
                    End If

                    trialKey = CType(OpenRegistryKey(baseKey, JoinStrings(rootPath, keyName), True), RegistryKey)

                    If trialKey IsNot Nothing Then
                        WriteRegistryValue(trialKey, NativeHelpers.GetString(1232), EncryptValue(Me.State, Me.Key, Me.Iv))
                        CloseRegistryKey(trialKey)
                    End If
                Catch
                End Try

                Try
                    If GetStringLength(GetAssemblyName(Me.OwnerType.Assembly).ToString()) > 0 AndAlso FileExists(GetAssemblyName(Me.OwnerType.Assembly).ToString()) Then
                        InvokeNativeCall(GetDirectoryPath(GetAssemblyName(Me.OwnerType.Assembly).ToString()), DecryptingLicenseProvider.StorageName, EncryptValue(Me.State, Me.Key, Me.Iv))
                    End If
                Catch
                End Try

                Try
                    Dim trialFile As New FileStream(CStr(JoinPathParts(GetSpecialFolderPath(Environment.SpecialFolder.CommonApplicationData), TrialResources.PathSeparator, DecryptingLicenseProvider.StorageName)), FileMode.Create, FileAccess.ReadWrite)
                    Dim data() As Byte = CType(EncodeText(GetUnicodeEncoding(), EncryptValue(Me.State, Me.Key, Me.Iv)), Byte())

                    WriteBytes(trialFile, data, 0, data.Length)

                    CloseStream(trialFile)
                Catch
                End Try

                ' Expiry uses >=, so with MaxRuns = 5 the fifth run expires, and MaxRuns = 0
                ' expires on the first call.
                If CType(Me.State, RsaCipher).RunCount >= CType(Me.Settings, LicenseKeyValidator).MaxRuns Then
                    ' There is no surrounding Try here, so exceptions from the host calls reach
                    ' the caller of RecordUsage.
                    ApplyStatus(GetHost(), LicenseStatus.EvaluationExpired)

                    If GetStorageKind(GetHost()) = LicenseSource.HDD Then
                        PersistStatus(GetHost(), GetEvaluationStatus(GetHost()))
                    End If

                    If GetStorageKind(GetHost()) = LicenseSource.ExternalAssembly Then
                        PersistAlternate(GetHost(), GetEvaluationStatus(GetHost()))
                    End If

                    DisposeTimer(Me.ExpiryTimer)

                    If CType(Me.Settings, LicenseKeyValidator).ShowRunsMessage Then
                        ' RunCount is at least MaxRuns here, so runsLeft is 0 or less and the
                        ' clamp shows 0. For example, 5 - 6 = -1 becomes 0.
                        Dim runsLeft As Integer = CType(Me.Settings, LicenseKeyValidator).MaxRuns - CType(Me.State, RsaCipher).RunCount

                        If runsLeft < 0 Then
                            runsLeft = 0
                        End If

                        Dim message As String = CStr(CType(Me.Settings, LicenseKeyValidator).RunsMessage)
                        message = CStr(ReplaceToken(message, TrialResources.RunsUsedToken, CType(Me.State, RsaCipher).RunCount.ToString()))
                        message = CStr(ReplaceToken(message, TrialResources.MaxRunsToken, CType(Me.Settings, LicenseKeyValidator).MaxRuns.ToString()))
                        message = CStr(ReplaceToken(message, TrialResources.RunsLeftToken, runsLeft.ToString()))

                        If CType(Me.Settings, LicenseKeyValidator).TerminateOnExpiry Then
                            ' Same schedule as the day check: the first tick at 90 s, then every
                            ' 30 s, with the reference held in the shared field.
                            ExpiryCallback.ActiveTimer = New System.Threading.Timer(AddressOf New ExpiryCallback().OnTick, Nothing, 90000, 30000)

                            Try
                                DecryptingLicenseProvider.EnableWindow(GetMainWindowHandle(GetCurrentProcessInfo()), False)
                            Catch
                            End Try
                        End If

                        DisplayTrialMessage(message)
                    End If

                    ' Termination does not depend on ShowRunsMessage. Unlike the day check,
                    ' nothing follows this call, so there is no Return.
                    If CType(Me.Settings, LicenseKeyValidator).TerminateOnExpiry Then
                        Try
                            DecryptingLicenseProvider.TerminateProcess(DecryptingLicenseProvider.GetCurrentProcessHandle(), 1)
                        Catch
                        End Try
                    End If
                End If
            End Sub

            Friend Shared Sub InitializeRuntime()
                Bootstrapper.WarmUp()
            End Sub

            Friend Shared Function GetHost() As Object
                Return StateHolder.GetState()
            End Function

            Friend Shared Sub SetCount(ByVal host As Object, ByVal count As Integer)
                CType(host, LicenseHost).SetRunCount(count)
            End Sub

            Friend Shared Function JoinStrings(ByVal first As Object, ByVal second As Object) As Object
                Return String.Concat(CStr(first), CStr(second))
            End Function

            Friend Shared Function UseLocalMachine() As Boolean
                Return DecryptingLicenseProvider.IsMachineWide()
            End Function

            Friend Shared Function OpenRegistryKey(ByVal baseKey As Object, ByVal subKeyName As Object, ByVal writable As Boolean) As Object
                Return CType(baseKey, RegistryKey).OpenSubKey(CStr(subKeyName), writable)
            End Function

            Friend Shared Function CreateRegistryKey(ByVal baseKey As Object, ByVal subKeyName As Object) As Object
                Return CType(baseKey, RegistryKey).CreateSubKey(CStr(subKeyName))
            End Function

            Friend Shared Function EncryptValue(ByVal cipher As Object, ByVal keyBytes As Object, ByVal ivBytes As Object) As Object
                Return CType(cipher, RsaCipher).Encrypt(CType(keyBytes, Byte()), CType(ivBytes, Byte()))
            End Function

            Friend Shared Sub WriteRegistryValue(ByVal targetKey As Object, ByVal valueName As Object, ByVal value As Object)
                CType(targetKey, RegistryKey).SetValue(CStr(valueName), value)
            End Sub

            Friend Shared Sub CloseRegistryKey(ByVal targetKey As Object)
                CType(targetKey, RegistryKey).Close()
            End Sub

            Friend Shared Function GetAssemblyName(ByVal target As Object) As Object
                Return NativeHelpers.GetLocationText(target)
            End Function

            Friend Shared Function GetStringLength(ByVal text As Object) As Integer
                Return CStr(text).Length
            End Function

            Friend Shared Function FileExists(ByVal filePath As Object) As Boolean
                Return File.Exists(CStr(filePath))
            End Function

            Friend Shared Function GetDirectoryPath(ByVal filePath As Object) As Object
                Return Path.GetDirectoryName(CStr(filePath))
            End Function

            Friend Shared Function InvokeNativeCall(ByVal first As Object, ByVal second As Object, ByVal third As Object) As UInteger
                Return DecryptingLicenseProvider.WriteStorageFile(first, second, third)
            End Function

            Friend Shared Function GetSpecialFolderPath(ByVal folder As Environment.SpecialFolder) As Object
                Return Environment.GetFolderPath(folder)
            End Function

            Friend Shared Function JoinPathParts(ByVal first As Object, ByVal second As Object, ByVal third As Object) As Object
                Return String.Concat(CStr(first), CStr(second), CStr(third))
            End Function

            Friend Shared Function GetUnicodeEncoding() As Object
                Return System.Text.Encoding.Unicode
            End Function

            Friend Shared Function EncodeText(ByVal textEncoding As Object, ByVal text As Object) As Object
                Return CType(textEncoding, System.Text.Encoding).GetBytes(CStr(text))
            End Function

            Friend Shared Sub WriteBytes(ByVal target As Object, ByVal buffer As Object, ByVal offset As Integer, ByVal count As Integer)
                CType(target, Stream).Write(CType(buffer, Byte()), offset, count)
            End Sub

            Friend Shared Sub CloseStream(ByVal target As Object)
                CType(target, Stream).Close()
            End Sub

            Friend Shared Sub ApplyStatus(ByVal host As Object, ByVal status As LicenseStatus)
                CType(host, LicenseHost).SetStatus(status)
            End Sub

            Friend Shared Function GetStorageKind(ByVal host As Object) As LicenseSource
                Return CType(host, LicenseHost).GetSource()
            End Function

            Friend Shared Function GetEvaluationStatus(ByVal host As Object) As LicenseStatus
                Return CType(host, LicenseHost).GetStatus()
            End Function

            Friend Shared Sub PersistStatus(ByVal host As Object, ByVal status As LicenseStatus)
                CType(host, LicenseHost).PersistToDisk(status)
            End Sub

            Friend Shared Sub PersistAlternate(ByVal host As Object, ByVal status As LicenseStatus)
                CType(host, LicenseHost).PersistToAssembly(status)
            End Sub

            Friend Shared Sub DisposeTimer(ByVal target As Object)
                CType(target, System.Threading.Timer).Dispose()
            End Sub

            Friend Shared Function ReplaceToken(ByVal text As Object, ByVal oldValue As Object, ByVal newValue As Object) As Object
                Return CStr(text).Replace(CStr(oldValue), CStr(newValue))
            End Function

            Friend Shared Function GetCurrentProcessInfo() As Object
                Return Process.GetCurrentProcess()
            End Function

            Friend Shared Function GetMainWindowHandle(ByVal target As Object) As IntPtr
                Return CType(target, Process).MainWindowHandle
            End Function

            Friend Shared Sub DisplayTrialMessage(ByVal message As Object)
                DecryptingLicenseProvider.ShowMessage(message)
            End Sub
        End Class

        ''' <summary>
        ''' Holds an object together with a native handle.
        ''' </summary>
        <ComVisible(True)>
        Friend Structure WrappedHandle
            Friend Target As Object
            Friend Handle As IntPtr

            Public Sub New(ByVal targetValue As Object, ByVal handleValue As IntPtr)
                InitializeRuntime()
                Me.Target = targetValue
                Me.Handle = handleValue
            End Sub

            Public Function GetTarget() As Object
                Return Me.Target
            End Function

            Public Function GetHandle() As IntPtr
                Return Me.Handle
            End Function

            ''' <summary>
            ''' The conversion is Narrowing, so callers must write CType explicitly to get the
            ''' handle.
            ''' </summary>
            Public Shared Narrowing Operator CType(ByVal value As WrappedHandle) As IntPtr
                Return value.Handle
            End Operator

            Public Shared Function ExtractHandle(ByVal value As WrappedHandle) As IntPtr
                Return value.Handle
            End Function

            Friend Shared Sub InitializeRuntime()
                Bootstrapper.WarmUp()
            End Sub
        End Structure

        <LicenseProvider(GetType(DecryptingLicenseProvider))>
        Partial Private Class LicenseValidator
            ''' <summary>
            ''' The token is resolved to a type at run time. LicenseManager.Validate throws
            ''' LicenseException when no valid license is granted for that type.
            ''' </summary>
            Friend Sub ValidateLicense()
                ValidateType(ResolveType(ResolveTypeHandle(33554450)))
            End Sub

            Public Sub New()
                InitializeRuntime()
                RegisterInstance(Me)
            End Sub

            Friend Shared Function ResolveTypeHandle(ByVal token As Integer) As RuntimeTypeHandle
                Return MetadataResolver.ResolveTypeHandle(token)
            End Function

            Friend Shared Function ResolveType(ByVal handle As RuntimeTypeHandle) As Type
                Return Type.GetTypeFromHandle(handle)
            End Function

            Friend Shared Sub ValidateType(ByVal targetType As Type)
                LicenseManager.Validate(targetType)
            End Sub

            Friend Shared Sub InitializeRuntime()
                Bootstrapper.WarmUp()
            End Sub
        End Class

        Partial Private Class TrialLicense
            Inherits License

            Private Owner As Object
            Private Key As Object

            Public Sub New(ByVal ownerValue As Object, ByVal keyValue As String)
                InitializeRuntime()
                RegisterInstance(Me)
                Me.Owner = ownerValue
                Me.Key = keyValue
            End Sub

            ''' <summary>
            ''' The key passed to the constructor is returned unchanged.
            ''' </summary>
            Public Overrides ReadOnly Property LicenseKey() As String
                Get
                    Return CStr(Me.Key)
                End Get
            End Property

            ''' <summary>
            ''' Nothing is released, so the license can be disposed more than once.
            ''' </summary>
            Public Overrides Sub Dispose()
            End Sub

            Friend Shared Sub InitializeRuntime()
                Bootstrapper.WarmUp()
            End Sub
        End Class

        Friend Structure NativeNode
            Public Handle As IntPtr
            Public Primary As NativeShortName
            Public Secondary As NativeShortName
            Public Flags As Integer
        End Structure

        <System.CodeDom.Compiler.GeneratedCode("wsdl", "2.0.50727.42")>
        Friend Delegate Sub CompletedEventHandler(ByVal sender As Object, ByVal e As CompletedEventArgs)

        Friend Structure NativeRecord
            Public Handle As IntPtr
            Public Attributes As Integer
            ''' <summary>
            ''' ByValTStr fixes the field to 260 characters. Longer strings are truncated when
            ''' marshaled, to make room for the terminator.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
            Public FileName As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=132)>
            Public AlternateName As String
            Public Size As UInteger
            ''' <summary>
            ''' Exactly 8 bytes are marshaled, so the array must have that length when the structure
            ''' is passed to native code.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)>
            Public Data() As Byte
            Public Flags As Integer
            Public CreationTime As UInteger
            Public AccessTime As UInteger
            Public Reserved As IntPtr
            Public Header As NativeNode
            Public Body As NativeNode
            Public Footer As NativeNode
            Public IsValid As Boolean
            Public Left As NativeNode
            Public Right As NativeNode
            Public Width As Integer
            Public Height As Integer
        End Structure

        Friend Structure NativeShortName
            ''' <summary>
            ''' Fixed at 16 characters, including the terminator, when marshaled.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)>
            Public Name As String
        End Structure
    End Class
End Namespace
