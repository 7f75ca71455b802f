Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Text
Imports System.Globalization
Imports System.Management
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices

Namespace App.Licensing
Friend Class LicenseManager

    ''' <summary>
    ''' Cached result of ValidateLicense, filled on the first GetActivationState call.
    ''' GetActivationMessage also sets it to True after a successful activation, so the rest of the
    ''' process sees the new state without validating again.
    ''' </summary>
    Private Shared mDemoLic As Boolean? = Nothing
    ''' <summary>
    ''' Background worker for install telemetry. Because it is WithEvents, TelemetryWorker_DoWork is
    ''' wired to it through Handles. It is a single shared instance, so a second ReportInstall while
    ''' it is still running would make RunWorkerAsync throw InvalidOperationException.
    ''' </summary>
    Private Shared WithEvents mTelemetryWorker As New BackgroundWorker
    ''' <summary>
    ''' Passed to GetAlgorithm as the salt source for every Encrypt and Decrypt of the stored token.
    ''' Changing it makes existing saved tokens decrypt to garbage or throw.
    ''' </summary>
    Private Shared mSecretPhrase As String = "<SECRET_PHRASE>"

    ''' <summary>
    ''' Win32 drive type query; its numeric result is cast straight to IO.DriveType in GetDriveKind.
    ''' </summary>
    <DllImport("Kernel32.dll", EntryPoint:="GetDriveType")>
    Private Shared Function GetDriveType(ByVal rootPathName As String) As UInteger
    End Function

    ''' <summary>
    ''' Win32 volume query; only the volume serial number output is used, in GetVolumeSerial.
    ''' </summary>
    <DllImport("Kernel32.dll", EntryPoint:="GetVolumeInformation")>
    Private Shared Function GetVolumeInformation(ByVal RootPathName As String, ByVal VolumeNameBuffer As System.Text.StringBuilder, ByVal VolumeNameSize As UInteger, ByRef VolumeSerialNumber As UInteger, ByRef MaximumComponentLength As UInteger, ByRef FileSystemFlags As UInteger, ByVal FileSystemNameBuffer As System.Text.StringBuilder, ByVal nFileSystemNameSize As UInteger) As UInteger
    End Function

    ''' <summary>
    ''' Sends the product code, license state, hardware ID, app version and OS to the activation
    ''' endpoint and turns the reply into a user message. It returns "" on success, a message on any
    ''' failure, and Nothing if an exception escapes.
    ''' </summary>
    Friend Shared Function GetActivationMessage(ByVal o As Object) As String

        Dim sIsLic As String

        '--- Collect Telemetry Data ---
        'get the OS bits
        Dim OSbits As String = If(Environment.Is64BitOperatingSystem, "64 Bit", "32 Bit")
        'Get the OS Version
        Dim OSVersion As String = System.Environment.OSVersion.ToString()

        'get license state
        If IsHardwareMatch() OrElse HasLicenseFiles() Then
            ' Licensed if the stored token matches this machine's hardware ID, or if
            ' non-evaluation license files are present.
            sIsLic = "1"
        Else
            sIsLic = "0"
        End If
        ' For example, a version string reduced to " NT 10.0.19045.0" becomes " NT 10.0.19045.0-64
        ' Bit".
        OSVersion = OSVersion.Replace("Microsoft Windows", "") & "-" & OSbits

        ' The fields are concatenated without URL encoding, so a value containing & or = would
        ' split into extra form fields.
        Dim myParams As String = "ProductCode=" & CStr(o) &
                        "&IsLicensed=" & sIsLic &
                        "&HardwareID=" & GetHardwareId() &
                        "&AppVersion=" & Assembly.GetExecutingAssembly.GetName.Version.ToString() &
                        "&OSVersion=" & OSVersion

        Dim responseCode As String
        Dim sAnswer As String
        Try

            ' PostRequest never throws on network errors; it returns "Error: " plus the exception
            ' message, which the StartsWith check below relies on.
            responseCode = PostRequest("https://bririvel.example/products/ChemProject/ChemPro_Activation.php", myParams)

            ' A reply containing raw PHP source means the server returned the script instead of
            ' running it; the user also sees a message box here.
            If responseCode.Contains("<?php") Then
                'htaccess in the server misbehaves!
                MsgBox("htaccess misconfiguration!")
                sAnswer = "htaccess error!"
            ElseIf responseCode.StartsWith("Error:") Then
                'error has happened
                sAnswer = responseCode

            Else
                ' The reply is "Status/field/field/...". The first segment selects the outcome,
                ' and on success the rest forms the license token.
                Dim mySplit() As String = responseCode.Split("/"c)

                Select Case mySplit(0)
                    Case "Fail_Entry_Blocked"
                        sAnswer = "Your license was disabled on the license server. Please contact the BririVel support."
                    Case "Fail_Wrong_IP"
                        sAnswer = "Your site license criteria are not met for activation."
                    Case "Fail_Invalid_ActivationCode"
                        sAnswer = "Your activation code is incorrect. Please try again."
                    Case "Fail_Subscription_Expired"
                        sAnswer = "Your current subscription period has expired. Please renew your subscription license."
                    Case "Fail_Auto_Activate"
                        sAnswer = "The hardware associated with your activation code has changed. Please contact the BririVel support."
                    Case "OK_Updated_SiteData", "OK_Auto_Activated", "OK_Activate_Success"
                        If mySplit.Count > 1 Then
                            ' Rejoining with "/" keeps the token's inner separators. For example,
                            ' "OK_Activate_Success/1/0/KEY/SERIAL/6.1.1/x/2030-01-01" stores
                            ' "1/0/KEY/SERIAL/6.1.1/x/2030-01-01", which ValidateLicense later
                            ' reads by index.
                            Dim myToken As String = Encrypt(String.Join("/", mySplit.Skip(1)), mSecretPhrase)
                            My.Settings.LicenseToken = myToken
                            ' Persisting the setting is what lets later runs find the token
                            ' through Decrypt.
                            My.Settings.Save()
                            ' Overrides the cached validation so GetActivationState reports
                            ' licensed immediately.
                            mDemoLic = True
                            sAnswer = ""
                        Else
                            ' A success status with no token fields is treated as a failure.
                            sAnswer = "The server license token is invalid!"
                        End If
                    Case "Fail_Upgrade_Permission"
                        sAnswer = "A licensed version must be installed before upgrading!"
                    Case "Fail_Upgrade_Required"
                        sAnswer = "Sorry, you need to upgrade your license to run this current major application upgrade."
                    ' Confirmation leaves the stored token untouched; the "" result tells callers
                    ' everything is fine.
                    Case "OK_Confirmed"
                        sAnswer = ""
                    Case Else
                        sAnswer = "Unknown activation error. Please contact the BririVel support."
                End Select

            End If

        Catch
            ' Exceptions not caught inside PostRequest, such as a failing Encrypt or settings
            ' save, end here with Nothing. Callers compare the result with "", and in VB a Nothing
            ' string equals "".
            Return Nothing
        End Try

        Return sAnswer

    End Function

    ''' <summary>
    ''' Looks for license files that do not contain "evaluation.license" in their path. Both
    ''' searches require the executable to exist under the platform's Program Files folder.
    ''' </summary>
    Private Shared Function HasLicenseFiles() As Boolean

        'check if the application is installed in "..\Program Files (x86)\ChemProject" for 64-Bit
        Dim sInstall As String = If(Environment.Is64BitOperatingSystem, System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles))
        ' Without the installed executable, no license files count.
        If Not File.Exists(sInstall & "\ChemProject\ChemProject.exe") Then
            Return False
        End If

        'check for license files in "MyDocs\ChemProject\*.license"
        Dim sFolder As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\ChemProject"
        ' This early return also skips the Program Files search below, so license files there
        ' alone are not enough when the documents folder is missing.
        If Not My.Computer.FileSystem.DirectoryExists(sFolder) Then
            Return False
        End If

        'check if we have license files found in the sInstall directory
        Dim aLicensesHome As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(sFolder, FileIO.SearchOption.SearchTopLevelOnly, "*.license")
        ' Searches only the top level of the Program Files folder itself.
        Dim aLicensesInstall As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(sInstall, FileIO.SearchOption.SearchTopLevelOnly, "*.license")

        If aLicensesHome.Count > 0 Then
            If aLicensesHome.Where(Function(myPath)
                                       ' The lowercased full path is tested, so
                                       ' "Evaluation.License" is also excluded, as is any path
                                       ' merely containing that text.
                                       Return Not LCase(myPath).Contains("evaluation.license")
                                   End Function).Count > 0 Then
                Return True
            End If
        End If

        If aLicensesInstall.Count > 0 Then
            If aLicensesInstall.Where(Function(myPath)
                                          Return Not LCase(myPath).Contains("evaluation.license")
                                      End Function).Count > 0 Then
                'this is a licensed version upgraded from the DEMO version, the license files in the install directory were not deleted
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Compares the hardware ID stored at index 3 of the decrypted token with the current machine.
    ''' It is False when there is no token or the token has fewer than seven fields.
    ''' </summary>
    Friend Shared Function IsHardwareMatch() As Boolean

        Dim sToken As String = Decrypt(My.Settings.LicenseToken, mSecretPhrase)
        Dim sInfos() As String = sToken.Split("/"c)

        If sToken <> "" AndAlso sInfos.Length >= 7 Then
            Dim sDriveID As String = sInfos(3)

            Return (sDriveID = GetHardwareId())
        End If

        Return False

    End Function

    ''' <summary>
    ''' The path must equal the sample folder plus the file name exactly, character for character,
    ''' before the file is even loaded.
    ''' </summary>
    Friend Shared Function IsDemoSample(path As String) As Boolean

        'returns TRUE if we are in DEMO mode
        Try
            'check for running the "DemoSample.synt" and implement some code usage restrictions
            If path = ChemProjectUi.MainWindow.GetSampleDataFolder() & "\DemoSample.synt" Then
                ' Loading or inspecting the file can throw; the Catch below maps any failure to
                ' False.
                Dim mySynt As New BririVel.ChemProject.SynthesisElements.Synthesis(path)
                ' 3 branches, 1 with 8 steps, 2. named "Wittig Salt"
                If mySynt.Branches.Count = 3 AndAlso mySynt.Branches(1).Steps.Count = 8 AndAlso mySynt.Branches(2).Name = "Wittig Salt" Then
                    Return True
                Else
                    For Each myBranch In mySynt.Branches.AsObservableCollection
                        If myBranch.Steps.Count > 3 Then
                            'a branch has more steps than the demo sample
                            Return False
                        End If
                    Next
                    'no branch with more steps added to the file
                    Return True
                End If
            End If

            Return False
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Validation, and any server round trip it triggers, runs only once per process. After that,
    ''' the cached value is returned, or the value GetActivationMessage set after activating.
    ''' </summary>
    Friend Shared Function GetActivationState() As Boolean?

        If IsNothing(mDemoLic) Then mDemoLic = ValidateLicense()
        Return mDemoLic

    End Function

    ''' <summary>
    ''' Reads the token fields and re-contacts the server only when something looks off: an expired
    ''' date, a lifetime license behind the app's major version, or a hardware mismatch. Any server
    ''' failure message is shown and the result is False.
    ''' </summary>
    Private Shared Function ValidateLicense() As Boolean

        Dim mlicURL As String
        Dim mValid As Boolean

        Dim sToken As String = Decrypt(My.Settings.LicenseToken, mSecretPhrase)
        Dim sInfos() As String = sToken.Split("/"c)

        If sToken <> "" AndAlso sInfos.Length >= 7 Then
            ' Val of "1" gives 1, which converts to True.
            Dim bSite As Boolean = Val(sInfos(0))
            Dim bNetw As Boolean = Val(sInfos(1))
            Dim sLicKey As String = sInfos(2)
            Dim sDriveID As String = sInfos(3)
            Dim sLicVers As String = sInfos(4)                 'the licensed major version like "6.1.1"
            ' Index 6 holds the expiration as yyyy-MM-dd, and "0000-00-00" marks a lifetime
            ' license.
            Dim sExpiration As String = sInfos(6)

            If sExpiration <> "0000-00-00" Then
                'ok no lifetime license, check the expiration date
                Dim mNow As DateTime = Date.Now
                Dim mNowStr As String = mNow.ToString("yyyy-MM-dd")

                ' Both strings use yyyy-MM-dd, so ordinal string order matches date order.
                If sExpiration < mNowStr Then

                    'check again to confirm its really expired
                    mlicURL = GetActivationMessage(sLicKey)
                    ' An empty answer, or Nothing, means the server confirmed or renewed the
                    ' license, so validation continues to the hardware check.
                    If mlicURL = "" Then
                        'all is ok
                    Else
                        'show error
                        MsgBox(mlicURL & vbNewLine & vbNewLine & "The application is continuing in DEMO mode now.", MsgBoxStyle.Exclamation, "License Error")
                        Return False
                    End If

                End If
            Else
                'check if our license is a major version behind the installed version
                If CInt(Val(Assembly.GetExecutingAssembly.GetName.Version.ToString.Split("."c).First)) > CInt(Val(sLicVers.Split("."c).First)) Then
                    mlicURL = GetActivationMessage(sLicKey)
                    If mlicURL <> "" Then
                        MsgBox(mlicURL & vbNewLine & vbNewLine & "The application is continuing in DEMO mode now.", MsgBoxStyle.Exclamation, "License Error")
                        Return False
                    End If
                End If
            End If

            'check for violation to the hardware lock
            If GetHardwareId() <> sDriveID Then
                mlicURL = GetActivationMessage(sLicKey)
                If mlicURL <> "" Then
                    MsgBox(mlicURL & vbNewLine & vbNewLine & "The application is continuing in DEMO mode.", MsgBoxStyle.Exclamation, "License Error")
                    Return False
                End If
            End If
            ' Reached when no server call was needed, or every server call returned no message.
            mValid = True

        Else
            'no valid license token, DEMO mode
            mValid = False

        End If

        Return mValid

    End Function

    ''' <summary>
    ''' Returns token index 2, the same key ValidateLicense sends as ProductCode. It returns "" when
    ''' there is no usable token.
    ''' </summary>
    Friend Shared Function GetProductCode() As String

        Dim mLicVers As String
        Dim sToken As String = Decrypt(My.Settings.LicenseToken, mSecretPhrase)
        Dim sInfos() As String = sToken.Split("/"c)

        If sToken <> "" AndAlso sInfos.Length >= 7 Then
            mLicVers = sInfos(2)
        Else
            mLicVers = ""
        End If

        Return mLicVers

    End Function

    ''' <summary>
    ''' A lifetime license and a missing or short token both give Date.MaxValue. A malformed date
    ''' field makes ParseExact throw.
    ''' </summary>
    Friend Shared Function GetExpiryDate() As Date

        Dim mLicExp As String
        Dim sToken As String = Decrypt(My.Settings.LicenseToken, mSecretPhrase)
        Dim sInfos() As String = sToken.Split("/"c)

        If sToken <> "" AndAlso sInfos.Length >= 7 Then
            mLicExp = sInfos(6)
            If mLicExp <> "0000-00-00" Then
                Return Date.ParseExact(mLicExp, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
            Else
                Return Date.MaxValue
            End If
        Else
            Return Date.MaxValue
        End If

    End Function

    ''' <summary>
    ''' Sends telemetry on the background worker so the caller does not wait on the network. The
    ''' third value is "1" for a first start and "2" otherwise.
    ''' </summary>
    Friend Shared Sub ReportInstall(bFirstStart As Boolean)

        Dim ArgList As New ArrayList

        With ArgList
            .Add(Assembly.GetExecutingAssembly.GetName.Version.ToString)
            .Add(GetHardwareId())
            .Add(If(bFirstStart, "1", "2"))
        End With
        mTelemetryWorker.RunWorkerAsync(ArgList)

    End Sub

    Private Shared Sub TelemetryWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles mTelemetryWorker.DoWork

        'report anonymous data "AppVersion", "HardwareID", "FirstOrSecondStart"
        Dim argList As ArrayList = DirectCast(e.Argument, ArrayList)
        ' The ArrayList order set in ReportInstall maps to version, hardware ID and action. The
        ' parameter order of SendInstallTelemetry differs, so the argument positions must stay in
        ' step.
        SendInstallTelemetry(CStr(argList(0)), CStr(argList(1)), CStr(argList(2)))

    End Sub

    ''' <summary>
    ''' Here o is the app version, s the hardware ID and a the action code. Any server reply,
    ''' including an error string, is ignored.
    ''' </summary>
    Private Shared Sub SendInstallTelemetry(ByVal o As Object, ByVal s As Object, ByVal a As Object)

        Dim myParams As String
        Dim sTimeZone As String
        Dim myTimeOffset As TimeSpan

        ' BaseUtcOffset ignores daylight saving, so a +5:30 zone always sends "5.5". The number is
        ' formatted with the current culture, so some locales send "5,5".
        myTimeOffset = System.TimeZoneInfo.Local.BaseUtcOffset
        sTimeZone = myTimeOffset.TotalHours.ToString
        Dim OSbits As String
        'Get the OS bits
        OSbits = If(Environment.Is64BitOperatingSystem, "64 Bit", "32 Bit")
        'Get the OS Version
        Dim OSVersion As String = System.Environment.OSVersion.ToString()

        OSVersion = OSVersion.Replace("Microsoft Windows", "")

        myParams = "driveID=" & CStr(s) &
                    "&appVersion=" & CStr(o) &
                    "&timeZone=" & sTimeZone &
                    "&OSVersion=" & OSVersion &
                    "&OSBits=" & OSbits &
                    "&Action=" & CStr(a)

        PostRequest("https://bririvel.example/products/ChemProject/InstallTelemetry.php", myParams)

    End Sub

    ''' <summary>
    ''' Posts form data as ASCII and returns the response body. Every exception is caught and turned
    ''' into a string starting "Error: ", so callers must inspect the text rather than catch.
    ''' </summary>
    Friend Shared Function PostRequest(ByVal sEndp As String, ByVal mdata As String) As String

        Dim encoding As New System.Text.ASCIIEncoding() 'Use UTF8Encoding for XML data
        Dim postData As String = mdata
        ' Empty data sends a body of length 0.
        Dim postByteArray() As Byte = If(postData <> "", encoding.GetBytes(postData), Nothing)

        Try
            Dim request As WebRequest = WebRequest.Create(sEndp)
            request.Method = "POST"
            request.UseDefaultCredentials = True
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = If(IsNothing(postByteArray), 0, postByteArray.Length)

            Dim dataStream As Stream = request.GetRequestStream()

            If Not IsNothing(postByteArray) Then

                dataStream.Write(postByteArray, 0, postByteArray.Length)
            End If

            ' The request body must be closed before GetResponse sends it.
            dataStream.Close()

            Dim response As WebResponse = request.GetResponse()
            dataStream = response.GetResponseStream()
            Dim reader As New StreamReader(dataStream)
            Dim responseFromServer As String = reader.ReadToEnd()
            reader.Close()
            response.Close()

            Return responseFromServer

        Catch ex As Exception

            ' For example, a DNS failure returns "Error: " followed by the exception's message
            ' text.
            Return "Error: " & ex.Message

        End Try

    End Function

    ''' <summary>
    ''' The disk's hardware serial is preferred, and the volume serial is used only when WMI gives
    ''' nothing. The result is "" if the system directory has no drive-letter root.
    ''' </summary>
    Friend Shared Function GetHardwareId() As String

        Dim DriveLetter As String = ""
        ' For example, "C:\Windows\system32" reduces to "C:".
        Dim sSysdir As String = GetDriveRoot(Environment.SystemDirectory)

        If sSysdir <> "" Then
            'this returns the system drive where the OS was installed ("C:" and not "D:" !)
            DriveLetter = GetDiskSerial(sSysdir)

            'only if the hardware adapter does not support this, get it with getVolume!
            If DriveLetter = "" Then

                DriveLetter = GetVolumeSerial(sSysdir)

            End If
        End If

        Return DriveLetter

    End Function

    ''' <summary>
    ''' The return value of GetVolumeInformation is ignored, so on failure the serial stays 0 and
    ''' "0" is returned.
    ''' </summary>
    Private Shared Function GetVolumeSerial(sDriveName As String) As String

        Dim VolumeSerialNo As UInteger = 0 ' Drive serial number (i.e. volume ID).
        Dim MaxComponentLength As UInteger = 0 ' Maximum file name component supported
        Dim VolumeNameBuffer As New System.Text.StringBuilder(256)
        Dim VolumeNameSize As UInteger = VolumeNameBuffer.Capacity
        Dim dwSysFlags As UInteger ' Various file system flags
        Dim FileSystemNameBuf As New System.Text.StringBuilder(256)
        Dim FileSystemNameSize As UInteger = FileSystemNameBuf.Capacity
        Dim WindowsVolumeNumber As ULong
        Dim mySerial As String

        ' "C:" becomes "C:\\" here; in VB the two backslashes are literal.
        sDriveName = sDriveName & "\\"

        WindowsVolumeNumber = GetVolumeInformation(sDriveName, VolumeNameBuffer, VolumeNameSize, VolumeSerialNo, MaxComponentLength, dwSysFlags, FileSystemNameBuf, FileSystemNameSize)

        mySerial = System.Convert.ToString(VolumeSerialNo)

        Return mySerial

    End Function

    Private Shared Function GetDriveKind(sDriveName As String) As IO.DriveType

        ' The Win32 drive type codes share their numbers with the IO.DriveType members, so a plain
        ' cast maps them.
        Return CType(System.Convert.ToInt32(GetDriveType(GetDriveRoot(sDriveName))), IO.DriveType)

    End Function

    Private Shared Function GetDriveRoot(sDrive As String) As String

        ' GetDirectoryRoot returns "C:\" for a local path. The slice up to and including the
        ' volume separator leaves "C:". Without a separator, idx is -1 and the result is "".
        Dim rootPath As String = Directory.GetDirectoryRoot(sDrive)
        Dim idx As Integer = rootPath.IndexOf(Path.VolumeSeparatorChar)

        Return rootPath.Substring(0, idx + 1)

    End Function

    ''' <summary>
    ''' Walks WMI associations from the logical disk to its partitions, then to the physical drives,
    ''' and returns the first drive's serial. Any exception returns "".
    ''' </summary>
    Private Shared Function GetDiskSerial(sPar As String) As String

        Try
            Using logicalDisks = New System.Management.ManagementObjectSearcher("ASSOCIATORS OF {Win32_LogicalDisk.DeviceID='" & sPar & "'} WHERE ResultClass=Win32_DiskPartition")

                For Each partition As Object In logicalDisks.Get
                    Using physicalDrives = New System.Management.ManagementObjectSearcher("ASSOCIATORS OF {Win32_DiskPartition.DeviceID='" & partition("DeviceID").ToString & "'} WHERE ResultClass=Win32_DiskDrive")

                        For Each sSerial In physicalDrives.Get
                            Dim HDID As String = CStr(sSerial("SerialNumber"))
                            ' Leading and trailing '2' and '0' characters are stripped, then
                            ' whitespace. For example, "20ABC02 " becomes "ABC02 " and then
                            ' "ABC02"; the first Trim stops at the trailing space.
                            HDID = HDID.Trim("2"c, "0"c).Trim
                            Return HDID
                        Next

                    End Using
                Next

            End Using
        Catch
            Return ""
        End Try
        Return ""

    End Function

    ''' <summary>
    ''' Produces Base64 ciphertext with a key and IV derived only from the phrase, so Decrypt with
    ''' the same phrase reverses it.
    ''' </summary>
    Friend Shared Function Encrypt(ByVal text As String, ByVal sSecretPhrase As String) As String

        ' Check arguments.
        If (String.IsNullOrEmpty(text)) Then Throw New ArgumentNullException("text")
        ' Create a new RijndaelManaged class.  We will use it to encrypt the text.
        Dim algorithm As RijndaelManaged = GetAlgorithm(sSecretPhrase)
        ' Key and IV come straight from GetAlgorithm, so the output is deterministic for a given
        ' text and phrase.
        Dim encryptor As ICryptoTransform = algorithm.CreateEncryptor(algorithm.Key, algorithm.IV)
        ' The MemoryStream is read only after both Using blocks close. Disposing the CryptoStream
        ' writes the final padded block, and ToArray still works on a closed MemoryStream.
        Dim msEncrypt As New MemoryStream
        Using csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
            Using swEncrypt As New StreamWriter(csEncrypt)
                swEncrypt.Write(text)
            End Using
        End Using
        ' The decrypted text is discarded. The call's only effect is that a failed round trip
        ' throws here, before any token is returned.
        Decrypt(Convert.ToBase64String(msEncrypt.ToArray), sSecretPhrase)
        Return Convert.ToBase64String(msEncrypt.ToArray)

    End Function

    ''' <summary>
    ''' Returns "" for empty or non-Base64 input, which is why callers test the token against ""
    ''' before splitting it. Ciphertext that is valid Base64 but was not made with this phrase makes
    ''' the read throw.
    ''' </summary>
    Friend Shared Function Decrypt(ByVal text As String, ByVal sSecretPhrase As String) As String
        ' Check arguments.
        If text <> "" AndAlso IsBase64String(text) Then

            ' Create a RijndaelManaged object used to decrypt the text.
            Dim algorithm As RijndaelManaged = GetAlgorithm(sSecretPhrase)
            Dim decryptor As ICryptoTransform = algorithm.CreateDecryptor(algorithm.Key, algorithm.IV)
            Dim fullCipher As Byte() = Convert.FromBase64String(text)
            Using msDecrypt As New MemoryStream(fullCipher)
                ' We will use these to read the data.
                Using csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read), srDecrypt As New StreamReader(csDecrypt)
                    ' Read the contents of the text.
                    Return srDecrypt.ReadToEnd()
                End Using
            End Using

        Else

            Return ""

        End If

    End Function

    ''' <summary>
    ''' Returns a Rijndael algorithm based upon the specified secret phrase.
    ''' </summary>
    Private Shared Function GetAlgorithm(ByVal secretPhrase As String) As RijndaelManaged
        ' Callers use the returned object directly.
        If secretPhrase Is Nothing Then Return Nothing
        Dim salt As Byte() = Encoding.ASCII.GetBytes(secretPhrase)

        ' Rfc2898DeriveBytes with its default iteration count. The same password and salt always
        ' yield the same byte stream.
        Dim pdb = New Rfc2898DeriveBytes("<KEY_DERIVATION_PASSWORD>", salt)

        Dim rmCrypto As New RijndaelManaged()
        ' Default RijndaelManaged sizes give a 256-bit key, so 32 bytes are taken, and a 128-bit
        ' block. Each GetBytes call continues the stream, so the 16 IV bytes follow the key bytes.
        rmCrypto.Key = pdb.GetBytes(CInt(rmCrypto.KeySize / 8))
        rmCrypto.IV = pdb.GetBytes(CInt(rmCrypto.BlockSize / 8))

        Return rmCrypto
    End Function

    ''' <summary>
    ''' Checks only shape, not that decoding succeeds. For example, "abc" fails on length, while
    ''' "QUJD" passes.
    ''' </summary>
    Public Shared Function IsBase64String(strInput As String) As Boolean

        ' trim trailing and leading whitespace
        strInput = strInput.Trim()

        ' a base-64 representation will only
        '   1. contain characters from the base-64 character table
        '   2. and the length of the data will be divisible by 4
        If ((strInput.Length Mod 4) <> 0) Then Return False
        ' Trailing '=' padding is allowed after the alphabet characters, up to three; whitespace
        ' inside the string fails.
        If (Not Regex.IsMatch(strInput, "^[a-zA-Z0-9\+/]*={0,3}$",
                              RegexOptions.None)) Then Return False

        Return True

    End Function

End Class
End Namespace
