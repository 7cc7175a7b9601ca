' Groups small shared helpers, each of which casts its Object arguments with DirectCast to one
' concrete framework or project type and makes a single call on it. The rest of the class can then
' hold strings, assemblies, streams, crypto objects, registry keys and WMI objects as plain Object
' and still reach their members. The helpers keep no state of their own. The one process-wide
' effect is the RSA machine key store switch. Order rules come from the wrapped APIs: advance an
' enumerator before reading Current, name the hash on a signature deformatter before verifying,
' and flush a crypto stream's final block before taking its memory stream's bytes.
Imports System
Imports System.IO
Imports System.Text
Imports System.Drawing.Image
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.Reflection
Imports System.Collections
Imports System.Management

Namespace Licensing
Partial Friend Class DecryptingLicenseProvider
    Inherits System.ComponentModel.LicenseProvider

    ''' <summary>
    ''' Every helper here carries NoInlining, so each stays a separate call frame;
    ''' GetCallingAssembly depends on this. DirectCast throws InvalidCastException for an object of
    ''' another type but lets Nothing through, so a Nothing target fails later, at the member
    ''' access, with NullReferenceException.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetAssemblyName(ByVal target As Object) As Object
        Return DirectCast(target, System.Reflection.Assembly).GetName()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetAssemblyVersion(ByVal target As Object) As Object
        ' Expects the AssemblyName produced by GetAssemblyName, not the Assembly itself; passing
        ' the Assembly fails the cast. Version can be Nothing when the name carries no version.
        Return DirectCast(target, AssemblyName).Version
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ReplaceText(ByVal text As Object, ByVal oldValue As Object, ByVal newValue As Object) As Object
        ' Replaces every occurrence, not just the first: "a-b-c" with "-" replaced by "" gives
        ' "abc". A Nothing or empty oldValue throws; a Nothing newValue removes the matches.
        Return DirectCast(text, String).Replace(DirectCast(oldValue, String), DirectCast(newValue, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetAssemblyShortName(ByVal target As Object) As Object
        ' Gives only the simple name, without version, culture or public key token, unlike
        ' GetAssemblyFullName and GetAssemblyNameFullName.
        Return DirectCast(target, AssemblyName).Name
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetCurrentAppDomain() As Object
        ' The domain is returned as Object so that it can be passed back into GetLoadedAssemblies,
        ' GetAppBaseDirectory, GetAppDomainSetup and GetAppDomainData.
        Return AppDomain.CurrentDomain
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetLoadedAssemblies(ByVal domain As Object) As Object
        ' Returns the assemblies loaded at the moment of the call; anything loaded afterwards
        ' needs a fresh call.
        Return DirectCast(domain, AppDomain).GetAssemblies()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function AreStringsEqual(ByVal first As Object, ByVal second As Object) As Boolean
        ' The shared String.Equals compares ordinally and case-sensitively and never throws on
        ' Nothing. Two Nothing values give True, and one Nothing gives False. AreStringsDifferent
        ' relies on the same rules.
        Return String.Equals(DirectCast(first, String), DirectCast(second, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetOsVersion() As Object
        ' The OperatingSystem returned here is the input GetPlatformId and
        ' GetOperatingSystemVersion expect.
        Return Environment.OSVersion
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetPlatformId(ByVal system As Object) As PlatformID
        Return DirectCast(system, OperatingSystem).Platform
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetOperatingSystemVersion(ByVal system As Object) As Object
        ' The Version returned here feeds GetMajorVersion and GetMinorVersion.
        Return DirectCast(system, OperatingSystem).Version
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetMajorVersion(ByVal versionInfo As Object) As Integer
        ' Works on any System.Version, from the OS or from an assembly name; for version 6.1.7601
        ' this gives 6.
        Return DirectCast(versionInfo, System.Version).Major
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetMinorVersion(ByVal versionInfo As Object) As Integer
        ' For version 6.1.7601 this gives 1. Compare Major first, because 10.0 has a smaller Minor
        ' than 6.3.
        Return DirectCast(versionInfo, System.Version).Minor
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetAssemblyTypes(ByVal target As Object) As Object
        ' GetTypes throws ReflectionTypeLoadException when any type in the assembly cannot be
        ' loaded, so a caller walking the result must expect that.
        Return DirectCast(target, System.Reflection.Assembly).GetTypes()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetCustomAttributesOf(ByVal member As Object, ByVal inherit As Boolean) As Object
        ' Accepts a Type or any other MemberInfo. With inherit True, attributes declared on base
        ' types are included, and the result is an Object array that may be empty.
        Return DirectCast(member, MemberInfo).GetCustomAttributes(inherit)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ShowMessageBox(ByVal text As Object) As DialogResult
        ' Shows a modal box with only the text and an OK button, blocking the calling thread until
        ' the user dismisses it.
        Return MessageBox.Show(DirectCast(text, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetEntryAssembly() As Object
        ' Can return Nothing when the process was not started from a managed executable, so
        ' callers must check before passing the result to other helpers.
        Return System.Reflection.Assembly.GetEntryAssembly()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetBuilderCapacity(ByVal builder As Object) As Integer
        ' Capacity is the allocated character space, always at least the current length, not the
        ' number of characters written.
        Return DirectCast(builder, StringBuilder).Capacity
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetFullFilePath(ByVal fileName As Object) As Object
        ' Relative names are resolved against the process's current directory, which need not be
        ' the application's base directory. A Nothing or empty name throws.
        Return System.IO.Path.GetFullPath(DirectCast(fileName, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetEscapedCodeBase(ByVal target As Object) As Object
        ' EscapedCodeBase is a URI string, not a path. It must be turned into a System.Uri before
        ' GetUriScheme, GetUriLocalPath or GetUriFragment will accept it.
        Return DirectCast(target, System.Reflection.Assembly).EscapedCodeBase
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetUriScheme(ByVal location As Object) As Object
        ' Scheme comes back in lower case without the colon, so a local file gives "file".
        Return DirectCast(location, System.Uri).Scheme
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function PassThroughValue(ByVal value As Object) As Object
        ' Returns whatever Identity returns for the value, unchanged.
        Return Identity(value)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetUriLocalPath(ByVal location As Object) As Object
        ' LocalPath unescapes the URI and uses platform separators, turning a file URI into a
        ' usable file system path.
        Return DirectCast(location, System.Uri).LocalPath
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetUriFragment(ByVal location As Object) As Object
        ' Fragment includes the leading "#" when present and is empty otherwise.
        Return DirectCast(location, System.Uri).Fragment
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ConcatStrings(ByVal first As Object, ByVal second As Object) As Object
        ' String.Concat treats Nothing as empty, so joining Nothing with "x" yields "x" instead of
        ' throwing.
        Return String.Concat(DirectCast(first, String), DirectCast(second, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub SetMachineKeyStoreUsage(ByVal useMachineStore As Boolean)
        ' UseMachineKeyStore is a shared setting for the whole process. It affects
        ' RSACryptoServiceProvider instances created after it changes, so it must be set before
        ' the provider is constructed.
        RSACryptoServiceProvider.UseMachineKeyStore = useMachineStore
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetUnicodeEncoding() As Object
        ' UTF-16 little-endian, two bytes per character: "AB" encodes to 4 bytes. GetBytes adds no
        ' byte order mark.
        Return System.Text.Encoding.Unicode
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetEncodedBytes(ByVal textEncoding As Object, ByVal text As Object) As Object
        Return DirectCast(textEncoding, System.Text.Encoding).GetBytes(DirectCast(text, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ComputeHashBytes(ByVal algorithm As Object, ByVal data As Object) As Object
        ' The digest length depends only on the algorithm, for example 20 bytes for SHA1 and 32
        ' for SHA256, whatever the input size.
        Return DirectCast(algorithm, HashAlgorithm).ComputeHash(DirectCast(data, Byte()))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ForwardIk() As Object
        ' Returns ik's result as is; any exception from it propagates to the caller.
        Return ik()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetStringLength(ByVal text As Object) As Integer
        ' Length counts UTF-16 code units, so a character outside the basic plane counts as 2.
        Return DirectCast(text, String).Length
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ForwardDecryptString(ByVal value As Object) As Object
        ' Hands the value straight to DecryptString and returns its result without change.
        Return DecryptString(value)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function InsertString(ByVal text As Object, ByVal startIndex As Integer, ByVal value As Object) As Object
        ' startIndex may range from 0 to the string's length inclusive: "ABCD" with "-" inserted
        ' at 2 gives "AB-CD", while index 5 throws ArgumentOutOfRangeException.
        Return DirectCast(text, String).Insert(startIndex, DirectCast(value, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub SetPersistKeyInCsp(ByVal provider As Object, ByVal persist As Boolean)
        ' False means the key container is removed when the provider is cleared or disposed,
        ' instead of being kept for later use.
        DirectCast(provider, RSACryptoServiceProvider).PersistKeyInCsp = persist
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function FindSubstringIndex(ByVal text As Object, ByVal value As Object) As Integer
        ' Returns -1 when the value is absent and 0 for an empty value. The comparison uses the
        ' current culture, not ordinal matching.
        Return DirectCast(text, String).IndexOf(DirectCast(value, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function FindLastSubstringIndex(ByVal text As Object, ByVal value As Object) As Integer
        ' For "a=b=c" and "=", IndexOf gives 1 and this gives 3. With SubstringOf, these two
        ' indexes split a string into its head "a" and tail "c".
        Return DirectCast(text, String).LastIndexOf(DirectCast(value, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function SubstringOf(ByVal text As Object, ByVal startIndex As Integer, ByVal length As Integer) As Object
        ' Throws ArgumentOutOfRangeException when startIndex plus length passes the end, so
        ' lengths derived from the index helpers must be checked against -1 first.
        Return DirectCast(text, String).Substring(startIndex, length)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function DecodeBase64(ByVal text As Object) As Object
        ' Throws FormatException unless the text, ignoring white space, has a length that is a
        ' multiple of 4 with valid padding. Each 4-character block yields up to 3 bytes, so 8
        ' characters ending in one "=" give 5 bytes.
        Return Convert.FromBase64String(DirectCast(text, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub ImportRsaParameters(ByVal rsaKey As Object, ByVal parameters As RSAParameters)
        ' Replaces any key the object held. For signature checks, a parameter set with only
        ' Modulus and Exponent is enough.
        DirectCast(rsaKey, RSA).ImportParameters(parameters)
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CreateHashAlgorithm(ByVal algorithmName As Object) As Object
        ' Returns Nothing for an unrecognised name rather than throwing, which makes the next hash
        ' helper fail with NullReferenceException.
        Return HashAlgorithm.Create(DirectCast(algorithmName, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub InitializeHashAlgorithm(ByVal algorithm As Object)
        ' Resets the hash state so the same object can start a new digest.
        DirectCast(algorithm, HashAlgorithm).Initialize()
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub SetSignatureHashAlgorithm(ByVal deformatter As Object, ByVal algorithmName As Object)
        ' The name must match the algorithm that produced the digest later handed to
        ' VerifySignatureBytes, and it must be set before that call.
        DirectCast(deformatter, AsymmetricSignatureDeformatter).SetHashAlgorithm(DirectCast(algorithmName, String))
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function VerifySignatureBytes(ByVal deformatter As Object, ByVal hash As Object, ByVal signature As Object) As Boolean
        ' VerifySignature takes the precomputed hash, not the original data. A mismatch returns
        ' False rather than throwing.
        Return DirectCast(deformatter, AsymmetricSignatureDeformatter).VerifySignature(DirectCast(hash, Byte()), DirectCast(signature, Byte()))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub ClearAsymmetricKey(ByVal algorithm As Object)
        ' Clear releases the key's resources; the object cannot be used afterwards.
        DirectCast(algorithm, AsymmetricAlgorithm).Clear()
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetStreamLength(ByVal source As Object) As Long
        ' Stream.Length throws NotSupportedException on streams that cannot seek.
        Return DirectCast(source, System.IO.Stream).Length
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ReadStreamBytes(ByVal source As Object, ByVal buffer As Object, ByVal offset As Integer, ByVal count As Integer) As Integer
        ' Read may return fewer bytes than count, and 0 only at end of stream, so a full buffer
        ' needs a loop that adds the returned counts.
        Return DirectCast(source, System.IO.Stream).Read(DirectCast(buffer, Byte()), offset, count)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub DisposeObject(ByVal target As Object)
        ' Works for any IDisposable through the interface, so one helper serves streams, readers,
        ' transforms and crypto objects alike.
        DirectCast(target, IDisposable).Dispose()
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetAsciiEncoding() As Object
        ' Decoding with ASCII turns any byte above 127 into "?", so non-ASCII data does not
        ' round-trip.
        Return System.Text.Encoding.ASCII
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function DecodeBytesRange(ByVal textEncoding As Object, ByVal bytes As Object, ByVal index As Integer, ByVal count As Integer) As Object
        ' Decodes only count bytes starting at index. A range outside the array throws
        ' ArgumentOutOfRangeException.
        Return DirectCast(textEncoding, System.Text.Encoding).GetString(DirectCast(bytes, Byte()), index, count)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetLastNativeError() As Integer
        ' Meaningful only right after a platform invoke declared with SetLastError, since a later
        ' native call can overwrite the stored value.
        Return Marshal.GetLastWin32Error()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetManagementInstances(ByVal managementClassObject As Object) As Object
        ' GetInstances runs a WMI query for every instance of the class. The collection it returns
        ' is walked with GetManagementEnumerator.
        Return DirectCast(managementClassObject, ManagementClass).GetInstances()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetManagementEnumerator(ByVal collection As Object) As Object
        ' The enumerator starts before the first object, so MoveToNextManagementObject must return
        ' True before GetCurrentManagementObject may be read.
        Return DirectCast(collection, ManagementObjectCollection).GetEnumerator()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetCurrentManagementObject(ByVal enumerator As Object) As Object
        ' Reading Current before the first successful MoveNext, or after MoveNext returned False,
        ' is invalid.
        Return DirectCast(enumerator, ManagementObjectCollection.ManagementObjectEnumerator).Current
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetManagementProperties(ByVal managementObject As Object) As Object
        ' Properties leads to GetPropertyDataByName and GetPropertyValue;
        ' GetManagementPropertyByName reaches the same value in one step.
        Return DirectCast(managementObject, ManagementBaseObject).Properties
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetPropertyDataByName(ByVal properties As Object, ByVal propertyName As Object) As Object
        ' Throws ManagementException when the class has no property of that name, rather than
        ' returning Nothing.
        Return DirectCast(properties, PropertyDataCollection).Item(DirectCast(propertyName, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetPropertyValue(ByVal data As Object) As Object
        ' Value is Nothing when WMI reports no value, so callers must check before casting it.
        Return DirectCast(data, PropertyData).Value
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function MoveToNextManagementObject(ByVal enumerator As Object) As Boolean
        ' Returns False once the collection is exhausted; this ends the walk.
        Return DirectCast(enumerator, ManagementObjectCollection.ManagementObjectEnumerator).MoveNext()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ForwardJf(ByVal value As Object) As Object
        ' Passes the value to jf and returns jf's result unchanged.
        Return jf(value)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ForwardJePair(ByVal first As Object, ByVal second As Object) As Object
        ' Passes both arguments, in order, to je and returns its result.
        Return je(first, second)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ForwardJk() As Object
        ' Returns jk's result unchanged.
        Return jk()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetManagementPropertyByName(ByVal managementObject As Object, ByVal propertyName As Object) As Object
        ' Returns the property's value directly, skipping the PropertyData step; an unknown name
        ' throws.
        Return DirectCast(managementObject, ManagementBaseObject).Item(DirectCast(propertyName, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ToUpperText(ByVal text As Object) As Object
        ' ToUpper uses the current culture, so under a Turkish culture "i" becomes a dotted
        ' capital and comparisons with fixed upper-case text can fail.
        Return DirectCast(text, String).ToUpper()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ConcatFourStrings(ByVal first As Object, ByVal second As Object, ByVal third As Object, ByVal fourth As Object) As Object
        ' Nothing in any position counts as empty, so the result is never Nothing.
        Return String.Concat(DirectCast(first, String), DirectCast(second, String), DirectCast(third, String), DirectCast(fourth, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ForwardJd(ByVal first As Object, ByVal second As Object) As Object
        ' Forwards both arguments, in order, to jd.
        Return jd(first, second)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function SplitByChars(ByVal text As Object, ByVal separators As Object) As Object
        ' Adjacent separators produce empty entries: "a,,b" split on "," gives three items, "a",
        ' "" and "b".
        Return DirectCast(text, String).Split(DirectCast(separators, Char()))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetStructureSize(ByVal structureType As System.Type) As Integer
        ' Marshal.SizeOf gives the unmanaged size of the structure, which can differ from its
        ' managed size. Use it to size the blocks from AllocateHGlobal.
        Return Marshal.SizeOf(structureType)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function AllocateHGlobal(ByVal size As IntPtr) As IntPtr
        ' The block is not zeroed and is outside the garbage collector's reach; it must be
        ' released with FreeHGlobal.
        Return Marshal.AllocHGlobal(size)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ReallocateHGlobal(ByVal memory As IntPtr, ByVal size As IntPtr) As IntPtr
        ' The block may move. After this call only the returned pointer is valid, and it is the
        ' one to free.
        Return Marshal.ReAllocHGlobal(memory, size)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function PtrToStructureValue(ByVal memory As IntPtr, ByVal structureType As System.Type) As Object
        ' Copies the unmanaged bytes into a new boxed structure, so later changes to the memory do
        ' not reach the returned object.
        Return Marshal.PtrToStructure(memory, structureType)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub FreeHGlobal(ByVal memory As IntPtr)
        ' Freeing the same pointer twice, or a pointer not from AllocHGlobal or ReAllocHGlobal,
        ' corrupts the process heap.
        Marshal.FreeHGlobal(memory)
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetAssemblyFullName(ByVal target As Object) As Object
        ' FullName includes name, version, culture and public key token, so two builds with
        ' different versions compare unequal.
        Return DirectCast(target, System.Reflection.Assembly).FullName
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetSortedListValue(ByVal list As Object, ByVal key As Object) As Object
        ' Returns Nothing for a missing key, and a Nothing key throws ArgumentNullException.
        Return DirectCast(list, SortedList).Item(key)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetReferencedAssemblyNames(ByVal target As Object) As Object
        ' Names come from the assembly's metadata; the referenced assemblies are not loaded by
        ' this call.
        Return DirectCast(target, System.Reflection.Assembly).GetReferencedAssemblies()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetAssemblyNameFullName(ByVal target As Object) As Object
        ' Gives the same display form as GetAssemblyFullName, but from an AssemblyName such as one
        ' from GetReferencedAssemblyNames.
        Return DirectCast(target, AssemblyName).FullName
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function OpenManifestResourceStream(ByVal target As Object, ByVal resourceName As Object) As Object
        ' Returns Nothing when no resource matches. Names are case-sensitive and include the
        ' namespace prefix listed by GetManifestResourceNames.
        Return DirectCast(target, System.Reflection.Assembly).GetManifestResourceStream(DirectCast(resourceName, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetReaderBaseStream(ByVal reader As Object) As Object
        ' BaseStream together with SetStreamPosition lets a caller jump to an offset before
        ' reading through the reader.
        Return DirectCast(reader, BinaryReader).BaseStream
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub SetStreamPosition(ByVal source As Object, ByVal position As Long)
        ' Setting Position on a stream that cannot seek throws NotSupportedException.
        DirectCast(source, System.IO.Stream).Position = position
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ReadReaderBytes(ByVal reader As Object, ByVal count As Integer) As Object
        ' At end of stream ReadBytes returns fewer than count bytes without throwing, so the
        ' result length must be checked.
        Return DirectCast(reader, BinaryReader).ReadBytes(count)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ForwardIj() As Object
        ' Returns ij's result unchanged.
        Return ij()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ForwardHz() As Boolean
        ' Returns hz's Boolean result unchanged.
        Return hz()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function OpenRegistrySubKey(ByVal registryKeyObject As Object, ByVal subKeyName As Object, ByVal writable As Boolean) As Object
        ' Returns Nothing when the subkey does not exist. writable False opens it read-only, which
        ' makes SetRegistryValue on it fail.
        Return DirectCast(registryKeyObject, RegistryKey).OpenSubKey(DirectCast(subKeyName, String), writable)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetRegistryValue(ByVal registryKeyObject As Object, ByVal valueName As Object) As Object
        ' Returns Nothing when the value is absent, so a missing entry and an empty key look alike
        ' to the caller.
        Return DirectCast(registryKeyObject, RegistryKey).GetValue(DirectCast(valueName, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function VerifyHashSignature(ByVal cipher As Object, ByVal text As Object, ByVal firstBytes As Object, ByVal secondBytes As Object) As Boolean
        ' Casts its arguments and calls RsaCipher.lh, returning its Boolean as is.
        Return DirectCast(cipher, RsaCipher).lh(DirectCast(text, String), DirectCast(firstBytes, Byte()), DirectCast(secondBytes, Byte()))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ForwardEs(ByVal value As Object) As Object
        ' Passes the value to NativeHelpers.GetLocationText and returns its result unchanged.
        Return App.Resources.NativeHelpers.GetLocationText(value)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function FileExists(ByVal fileName As Object) As Boolean
        ' File.Exists returns False instead of throwing for Nothing, empty or malformed names and
        ' for files the process may not see.
        Return System.IO.File.Exists(DirectCast(fileName, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetDirectoryOfPath(ByVal fileName As Object) As Object
        ' For "C:\a\b.txt" this gives "C:\a". A root directory or Nothing yields Nothing.
        Return System.IO.Path.GetDirectoryName(DirectCast(fileName, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ForwardIm(ByVal first As Object, ByVal second As Object) As Object
        ' Forwards both arguments, in order, to im.
        Return im(first, second)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetSpecialFolderPath(ByVal folder As Environment.SpecialFolder) As Object
        ' Resolves the folder for the current user or machine as the enumeration value selects.
        Return Environment.GetFolderPath(folder)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ForwardIq(ByVal value As Object) As Object
        ' Passes the value to iq and returns the result unchanged.
        Return iq(value)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function DecodeBytes(ByVal textEncoding As Object, ByVal bytes As Object) As Object
        ' Decodes the whole array; DecodeBytesRange handles a slice.
        Return DirectCast(textEncoding, System.Text.Encoding).GetString(DirectCast(bytes, Byte()))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetTickCount() As Integer
        ' TickCount counts milliseconds since system start and turns negative after about 24.9
        ' days, so comparing raw values across that point can mislead.
        Return Environment.TickCount
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CreateRegistrySubKey(ByVal registryKeyObject As Object, ByVal subKeyName As Object) As Object
        ' Opens the subkey for writing if it exists and creates it otherwise, so it also serves as
        ' a writable open.
        Return DirectCast(registryKeyObject, RegistryKey).CreateSubKey(DirectCast(subKeyName, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ComputeRsaValue(ByVal cipher As Object, ByVal firstBytes As Object, ByVal secondBytes As Object) As Object
        ' Casts both byte arrays and returns the result of RsaCipher.lm.
        Return DirectCast(cipher, RsaCipher).lm(DirectCast(firstBytes, Byte()), DirectCast(secondBytes, Byte()))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub SetRegistryValue(ByVal registryKeyObject As Object, ByVal valueName As Object, ByVal value As Object)
        ' The stored registry kind follows the value's runtime type: Integer is stored as a DWORD,
        ' String as a string, and Byte() as binary.
        DirectCast(registryKeyObject, RegistryKey).SetValue(DirectCast(valueName, String), value)
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub CloseRegistryKey(ByVal registryKeyObject As Object)
        ' Close releases the key handle; further use of the key object throws.
        DirectCast(registryKeyObject, RegistryKey).Close()
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ForwardWriteStorageFile(ByVal first As Object, ByVal second As Object, ByVal third As Object) As UInteger
        ' Forwards the three arguments, in order, to WriteStorageFile and returns its UInteger.
        Return WriteStorageFile(first, second, third)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub WriteStreamBytes(ByVal target As Object, ByVal buffer As Object, ByVal offset As Integer, ByVal count As Integer)
        ' Writes count bytes from buffer starting at offset. A range outside the buffer throws.
        DirectCast(target, System.IO.Stream).Write(DirectCast(buffer, Byte()), offset, count)
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub CloseStream(ByVal target As Object)
        ' Close also releases any resources owned by the stream.
        DirectCast(target, System.IO.Stream).Close()
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub SetCipherMode(ByVal algorithm As Object, ByVal mode As CipherMode)
        ' The mode is read when a transform is created, so it must be set before
        ' CreateSymmetricEncryptor or CreateSymmetricDecryptor.
        DirectCast(algorithm, SymmetricAlgorithm).Mode = mode
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CreateSymmetricEncryptor(ByVal algorithm As Object, ByVal key As Object, ByVal iv As Object) As Object
        ' Key and IV lengths must be valid for the algorithm, or CreateEncryptor throws.
        Return DirectCast(algorithm, SymmetricAlgorithm).CreateEncryptor(DirectCast(key, Byte()), DirectCast(iv, Byte()))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CombineFlags(ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean, ByVal flag4 As Boolean, ByVal flag5 As Boolean, ByVal flag6 As Boolean) As Object
        ' Passes the six flags, in order, to Resolve and returns its result.
        Return Resolve(flag1, flag2, flag3, flag4, flag5, flag6)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub FlushCryptoBlock(ByVal cryptoStreamObject As Object)
        ' Writes the final padded block. It must run before GetMemoryStreamBytes or the last block
        ' is lost, and it can be called only once per stream.
        DirectCast(cryptoStreamObject, CryptoStream).FlushFinalBlock()
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetMemoryStreamBytes(ByVal memory As Object) As Object
        ' ToArray copies the whole buffer regardless of Position and still works after the stream
        ' is closed.
        Return DirectCast(memory, MemoryStream).ToArray()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function EncodeBase64(ByVal bytes As Object) As Object
        ' Each 3 bytes become 4 characters, padded with "=": 5 bytes give 8 characters.
        Return Convert.ToBase64String(DirectCast(bytes, Byte()))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CreateSymmetricDecryptor(ByVal algorithm As Object, ByVal key As Object, ByVal iv As Object) As Object
        ' Uses the same key and IV rules as the encryptor. Wrong padding or key shows up as an
        ' exception when the final block is read.
        Return DirectCast(algorithm, SymmetricAlgorithm).CreateDecryptor(DirectCast(key, Byte()), DirectCast(iv, Byte()))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub CloseBinaryReader(ByVal reader As Object)
        ' Closing the reader also closes its underlying stream.
        DirectCast(reader, BinaryReader).Close()
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ValidateFirstKey(ByVal validator As Object, ByVal data As Object) As Boolean
        ' Casts the data and returns LicenseKeyValidator.nx's result.
        Return DirectCast(validator, LicenseKeyValidator).nx(DirectCast(data, Byte()))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ValidateSecondKey(ByVal validator As Object, ByVal data As Object) As Boolean
        ' Casts the data and returns LicenseKeyValidator.ny's result.
        Return DirectCast(validator, LicenseKeyValidator).ny(DirectCast(data, Byte()))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function AreStringsDifferent(ByVal first As Object, ByVal second As Object) As Boolean
        ' The exact negation of AreStringsEqual, so two Nothing values count as equal and give
        ' False.
        Return Not String.Equals(DirectCast(first, String), DirectCast(second, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetLicenseUsageMode(ByVal context As Object) As LicenseUsageMode
        ' UsageMode tells design-time license requests from run-time ones.
        Return DirectCast(context, LicenseContext).UsageMode
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetHashtableEnumerator(ByVal table As Object) As Object
        ' Entries come back in no defined order, and changing the table while walking it makes
        ' MoveNext throw InvalidOperationException.
        Return DirectCast(table, Hashtable).GetEnumerator()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetDictionaryKey(ByVal enumerator As Object) As Object
        ' Valid only after MoveToNextItem has returned True.
        Return DirectCast(enumerator, IDictionaryEnumerator).Key
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetDictionaryValue(ByVal enumerator As Object) As Object
        ' Valid only after MoveToNextItem has returned True.
        Return DirectCast(enumerator, IDictionaryEnumerator).Value
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function MoveToNextItem(ByVal enumerator As Object) As Boolean
        ' Works on any IEnumerator, including the Hashtable enumerator; False marks the end.
        Return DirectCast(enumerator, IEnumerator).MoveNext()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub FillRandomBytes(ByVal generator As Object, ByVal buffer As Object)
        ' Fills the whole buffer. System.Random is not a cryptographic generator, and the same
        ' seed repeats the same bytes.
        DirectCast(generator, System.Random).NextBytes(DirectCast(buffer, Byte()))
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub CopyArrayRange(ByVal sourceArray As Object, ByVal sourceIndex As Integer, ByVal destinationArray As Object, ByVal destinationIndex As Integer, ByVal length As Integer)
        ' Array.Copy handles overlapping ranges within one array and throws if either range runs
        ' past its array's end.
        System.Array.Copy(DirectCast(sourceArray, System.Array), sourceIndex, DirectCast(destinationArray, System.Array), destinationIndex, length)
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ReadReaderInt32(ByVal reader As Object) As Integer
        ' Reads 4 bytes as a little-endian Integer and throws EndOfStreamException if fewer
        ' remain.
        Return DirectCast(reader, BinaryReader).ReadInt32()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function EncodeBase64Range(ByVal bytes As Object, ByVal offset As Integer, ByVal length As Integer) As Object
        ' Encodes only length bytes from offset; 3 bytes give 4 characters.
        Return Convert.ToBase64String(DirectCast(bytes, Byte()), offset, length)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetCallingAssembly() As Object
        ' Because this helper is not inlined, the answer is the assembly of whatever method called
        ' this helper.
        Return System.Reflection.Assembly.GetCallingAssembly()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function AddToArrayList(ByVal list As Object, ByVal value As Object) As Integer
        ' Returns the index where the value landed, which equals the previous count.
        Return DirectCast(list, ArrayList).Add(value)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetExecutingAssembly() As Object
        ' Returns the assembly that contains this class.
        Return System.Reflection.Assembly.GetExecutingAssembly()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetArrayListItem(ByVal list As Object, ByVal index As Integer) As Object
        ' Throws ArgumentOutOfRangeException unless index is at least 0 and below
        ' GetArrayListCount.
        Return DirectCast(list, ArrayList).Item(index)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetManifestResourceNames(ByVal target As Object) As Object
        ' Gives the exact names OpenManifestResourceStream accepts.
        Return DirectCast(target, System.Reflection.Assembly).GetManifestResourceNames()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetArrayListCount(ByVal list As Object) As Integer
        Return DirectCast(list, ArrayList).Count
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetAppBaseDirectory(ByVal domain As Object) As Object
        ' BaseDirectory is the domain's application base, which need not be the process's current
        ' directory.
        Return DirectCast(domain, AppDomain).BaseDirectory
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function DirectoryExists(ByVal directoryName As Object) As Boolean
        ' Returns False rather than throwing for Nothing, malformed or inaccessible paths.
        Return System.IO.Directory.Exists(DirectCast(directoryName, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function FindArrayListIndex(ByVal list As Object, ByVal value As Object) As Integer
        ' Matches with Equals and returns -1 when the value is absent.
        Return DirectCast(list, ArrayList).IndexOf(value)
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetAppDomainSetup(ByVal domain As Object) As Object
        Return DirectCast(domain, AppDomain).SetupInformation
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetPrivateBinPath(ByVal setup As Object) As Object
        ' PrivateBinPath can be Nothing. When set, it is a semicolon-separated list of folders
        ' under the application base.
        Return DirectCast(setup, AppDomainSetup).PrivateBinPath
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetAppDomainData(ByVal domain As Object, ByVal dataName As Object) As Object
        ' Returns Nothing when no data is stored under that name.
        Return DirectCast(domain, AppDomain).GetData(DirectCast(dataName, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetDirectoryFiles(ByVal directoryName As Object, ByVal searchPattern As Object) As Object
        ' Results carry the directory as given, joined with each file name. A missing directory
        ' throws DirectoryNotFoundException.
        Return System.IO.Directory.GetFiles(DirectCast(directoryName, String), DirectCast(searchPattern, String))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetCurrentProcess() As Object
        Return System.Diagnostics.Process.GetCurrentProcess()
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetMainWindowHandle(ByVal proc As Object) As IntPtr
        ' IntPtr.Zero when the process has no main window, such as a console or service process.
        Return DirectCast(proc, System.Diagnostics.Process).MainWindowHandle
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub DisplayMessage(ByVal message As Object)
        ' Forwards the message to ShowMessage.
        ShowMessage(message)
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetCurrentDateTime() As DateTime
        ' Local time, which can jump back or forward with clock or daylight-saving changes.
        Return DateTime.Now
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub ClearSortedList(ByVal list As Object)
        DirectCast(list, SortedList).Clear()
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub AddToSortedList(ByVal list As Object, ByVal key As Object, ByVal value As Object)
        ' Add throws ArgumentException on a key already present; SetSortedListValue replaces
        ' instead.
        DirectCast(list, SortedList).Add(key, value)
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub SetSortedListValue(ByVal list As Object, ByVal key As Object, ByVal value As Object)
        ' Setting through the indexer adds the key if missing and overwrites it otherwise.
        DirectCast(list, SortedList).Item(key) = value
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetProcessName(ByVal proc As Object) As Object
        ' ProcessName omits the extension: a process started from app.exe reports "app".
        Return DirectCast(proc, System.Diagnostics.Process).ProcessName
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetProcessesByName(ByVal processName As Object) As Object
        ' The name must omit the extension, as ProcessName does. No match gives an empty array,
        ' not Nothing.
        Return System.Diagnostics.Process.GetProcessesByName(DirectCast(processName, String))
    End Function

End Class
End Namespace
