' Verifies and installs a signed activation that ties a subscription to this PC and Windows
' account. The constructor derives both ids, picks the supplied or embedded public key and quietly
' loads any existing activation file. Validate checks the RSA signature over the payload, then the
' product, the binding and the expiry, and InstallJson stores only JSON that passes. The
' properties read the cached grant, so IsValid and ThemeTier compare the expiry with the clock on
' every read.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Win32
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.OpenSsl
Imports Org.BouncyCastle.Security

Friend NotInheritable Class SubscriptionLicense
    Private ReadOnly _path As String
    Private ReadOnly _publicKey As String
    ''' <summary>
    ''' Stays Nothing until a file passes Validate. It keeps the last good grant when a later
    ''' install fails.
    ''' </summary>
    Private _grant As SubscriptionGrant
    Public ReadOnly Property MachineId As String
    Public ReadOnly Property DeviceId As String

    Public Sub New(Optional folder As String = Nothing, Optional device As String = Nothing,
                   Optional publicKey As String = Nothing, Optional machine As String = Nothing)
        ' Registry.GetValue returns the machine name when the MachineGuid value is absent.
        Dim hardwareId = If(machine, CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Cryptography",
                                                            "MachineGuid", Environment.MachineName)))
        ' The id is the first 24 hex characters (12 bytes) of the SHA-256 of the source string, in
        ' uppercase.
        _MachineId = If(machine, BitConverter.ToString(
            SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(hardwareId))).Replace("-", "").Substring(0, 24))
        ' The computer name is paired with the current account SID, so another Windows user on the
        ' same PC gets a different id. Mono does not implement the SID (User), so there the account
        ' name stands in for it.
        Dim identity = System.Security.Principal.WindowsIdentity.GetCurrent()
        Dim deviceBasis = If(device, Environment.MachineName & "|" &
                                     If(Environment.OSVersion.Platform = PlatformID.Win32NT, identity.User.Value, identity.Name))
        ' A supplied device value becomes the id unchanged, without hashing, as a supplied machine
        ' value does.
        _DeviceId = If(device, BitConverter.ToString(
            SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(deviceBasis))).Replace("-", "").Substring(0, 24))
        ' By default the file sits in a folder under the per-user local application data
        ' directory.
        _path = Path.Combine(
            If(folder, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "HSSPPrime")),
            "subscription.json")
        If publicKey IsNot Nothing Then
            _publicKey = publicKey
        Else
            ' Without a supplied key, the PEM text comes from an embedded resource. It is only
            ' parsed later, inside Validate.
            Using resource = GetType(SubscriptionLicense).Assembly.GetManifestResourceStream("HSSPPrime.SubscriptionPublicKey"),
                  reader = New StreamReader(resource)
                _publicKey = reader.ReadToEnd()
            End Using
        End If
        Try
            ' Files over 8192 bytes are skipped, and any read or validation failure is swallowed.
            ' A bad file therefore leaves no grant, while HasInstalledActivation still reports the
            ' file as present.
            If File.Exists(_path) AndAlso New FileInfo(_path).Length <= 8192 Then _grant = Validate(File.ReadAllText(_path))
        Catch
            _grant = Nothing
        End Try
    End Sub

    Public ReadOnly Property HasInstalledActivation As Boolean
        Get
            Return File.Exists(_path)
        End Get
    End Property

    Public ReadOnly Property IsValid As Boolean
        Get
            ' The expiry is checked again on each read, so a grant that was current at load turns
            ' invalid once its time passes, without any reload.
            Return _grant IsNot Nothing AndAlso _grant.ExpiresUtc > DateTimeOffset.UtcNow
        End Get
    End Property

    Public ReadOnly Property ThemeTier As Integer
        Get
            If Not IsValid Then Return 0
            ' Tiers outside 1 to 3 fall back to 1, so tier 0 or 7 gives 1 and tier 2 stays 2.
            Return If(_grant.Tier >= 1 AndAlso _grant.Tier <= 3, _grant.Tier, 1)
        End Get
    End Property

    Public ReadOnly Property Expiry As DateTimeOffset
        Get
            Return If(_grant Is Nothing, DateTimeOffset.MinValue, _grant.ExpiresUtc)
        End Get
    End Property

    Public Sub ImportFile(filePath As String)
        ' The size is checked before the file is read, so an oversized file is never loaded.
        If New FileInfo(filePath).Length > 8192 Then Throw New InvalidDataException("Activation file is too large.")
        Dim json = File.ReadAllText(filePath)
        InstallJson(json)
    End Sub

    Public Sub InstallJson(json As String)
        ' Validation runs first, so bad JSON throws before anything is written and the cached
        ' grant stays unchanged.
        Dim grant = Validate(json)
        Directory.CreateDirectory(Path.GetDirectoryName(_path))
        Dim tempPath = _path & ".tmp"
        Using stream = New FileStream(tempPath, FileMode.Create, FileAccess.Write, FileShare.None)
            Dim bytes = Encoding.UTF8.GetBytes(json)
            stream.Write(bytes, 0, bytes.Length)
            ' Flush(True) pushes the bytes to disk before the temp file takes the place of the
            ' real one.
            stream.Flush(True)
        End Using
        ' File.Replace needs an existing destination, so a first install moves the temp file
        ' instead.
        If File.Exists(_path) Then File.Replace(tempPath, _path, Nothing) Else File.Move(tempPath, _path)
        _grant = grant
    End Sub

    ''' <summary>
    ''' Reads a PEM public key, as RSA.ImportFromPem does on newer frameworks. Text without one throws.
    ''' </summary>
    Private Shared Function ReadPublicKey(pem As TextReader) As RSAParameters
        ' Any PEM object that is not RSA key parameters casts to Nothing and is rejected.
        Dim key = TryCast(New PemReader(pem).ReadObject(), RsaKeyParameters)
        If key Is Nothing Then Throw New ArgumentException("No public key is installed to check the activation signature.")
        Return DotNetUtilities.ToRSAParameters(key)
    End Function

    Private Function Validate(json As String) As SubscriptionGrant
        If json.Length > 8192 Then Throw New InvalidDataException("Invalid activation file.")
        Dim envelope = JsonSerializer.Deserialize(Of SignedActivation)(json)
        If envelope Is Nothing Then Throw New InvalidDataException("Invalid activation file.")
        ' Malformed Base64 in either field throws FormatException rather than
        ' InvalidDataException.
        Dim payload = Convert.FromBase64String(envelope.Payload)
        Using rsaKey = RSA.Create()
            rsaKey.ImportParameters(ReadPublicKey(New StringReader(_publicKey)))
            Dim signature = Convert.FromBase64String(envelope.Signature)
            ' The signature covers the raw decoded payload bytes. The payload is parsed as a grant
            ' only after a key has verified it.
            If Not rsaKey.VerifyData(payload, signature, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then
                ' Fall back to the second bundled public key.
                Using legacy = New StreamReader(GetType(SubscriptionLicense).Assembly.GetManifestResourceStream("HSSPPrime.LivePublicKey"))
                    ' Importing overwrites the first key in the same RSA object, so the second
                    ' check uses only the fallback key.
                    rsaKey.ImportParameters(ReadPublicKey(legacy))
                End Using
                If Not rsaKey.VerifyData(payload, signature, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then
                    Throw New InvalidDataException("Activation signature is invalid.")
                End If
            End If
        End Using
        Dim grant = JsonSerializer.Deserialize(Of SubscriptionGrant)(payload)
        If grant Is Nothing OrElse grant.Product <> "HSSPPrime" Then Throw New InvalidDataException("Invalid activation product.")
        ' A non-empty AccountIds list means a multi-account grant. The machine id must match, the
        ' list may hold at most five distinct ids, and this device id must be among them; three
        ' distinct ids including ours, on a matching machine, pass. Otherwise the grant's single
        ' DeviceId must equal ours.
        If grant.AccountIds IsNot Nothing AndAlso grant.AccountIds.Length > 0 Then
            If grant.MachineId <> MachineId OrElse grant.AccountIds.Length > 5 OrElse
               grant.AccountIds.Distinct(StringComparer.Ordinal).Count() <> grant.AccountIds.Length OrElse
               Not grant.AccountIds.Contains(DeviceId, StringComparer.Ordinal) Then
                Throw New InvalidDataException("This PC or Windows account is not covered by the five-account activation.")
            End If
        ElseIf grant.DeviceId <> DeviceId Then
            Throw New InvalidDataException("This activation belongs to another PC or user.")
        End If
        ' An expiry exactly equal to now already counts as expired.
        If grant.ExpiresUtc <= DateTimeOffset.UtcNow Then Throw New InvalidDataException("This subscription has expired.")
        Return grant
    End Function
End Class
