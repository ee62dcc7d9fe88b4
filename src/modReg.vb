Imports System
Imports System.Reflection
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Security
Imports System.Text

Module modReg

    ''' <summary>
    ''' Creates the subkey under the current user with default values only when it is missing, so
    ''' existing values are never reset. Each Update method calls this first, so the key exists
    ''' before it writes.
    ''' </summary>
    Public Sub SetNewKeys()
        Dim blnFoundSubkey As Boolean = False
        Dim key As RegistryKey
        Try
            'Check to see if key already exists
            If My.Computer.Registry.CurrentUser.OpenSubKey("Software\JalveZa\YT") IsNot Nothing Then
                blnFoundSubkey = True
            End If
            'If not create it
            If blnFoundSubkey = False Then
                ' First-run defaults are a Run count of "0", P of "Trial", a version string, and
                ' UP holding the encrypted word "Nothing".
                key = My.Computer.Registry.CurrentUser.CreateSubKey("Software\JalveZa\YT")
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\JalveZa\YT", "Run", "0")
                My.Computer.Registry.CurrentUser.OpenSubKey("Software\JalveZa\YT\P")
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\JalveZa\YT", "P", "Trial")
                My.Computer.Registry.CurrentUser.OpenSubKey("Software\JalveZa\YT\Version")
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\JalveZa\YT", "Version", "2.0.0.0")

                My.Computer.Registry.CurrentUser.OpenSubKey("Software\JalveZa\YT\UP")
                Dim strStoredUP As String = AES_Encrypt("Nothing", "PLACEHOLDER_PASSPHRASE")
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\JalveZa\YT", "UP", strStoredUP)

            End If

        Finally
            My.Computer.Registry.CurrentUser.Close()
        End Try

    End Sub

#Region "Run Key"
    ''' <summary>
    ''' Adds intRun to the stored Run value and writes the sum back as an integer. For example, a
    ''' stored "3" plus an argument of 1 stores 4, with the string converted through late binding.
    ''' </summary>
    Public Sub UpdateRunKey(intRun As Integer)
        SetNewKeys()
        'set data
        intRun = intRun + GetRunKey()
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\JalveZa\YT", "Run", intRun)
        My.Computer.Registry.CurrentUser.Close()
    End Sub

    ''' <summary>
    ''' Returns "0" when the Run value is absent, and Registry.GetValue returns Nothing if the
    ''' subkey itself is missing.
    ''' </summary>
    Public Function GetRunKey()
        ' get data
        Dim strRun As Object
        strRun = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\JalveZa\YT", "Run", "0")
        Return strRun
    End Function
#End Region



#Region "P Key"
    Public Sub UpdateTrialKey(strCode As String)
        SetNewKeys()
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\JalveZa\YT", "P", strCode)
        My.Computer.Registry.CurrentUser.Close()
    End Sub

    Public Function GetTrialKey()
        Dim strP As Object
        strP = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\JalveZa\YT", "P", "Trial")
        Return strP
    End Function

#End Region

#Region "UP Key"
    ''' <summary>
    ''' UP holds the Base64 ciphertext of the code, while UpdateTrialKey stores the same kind of
    ''' code in P as plain text.
    ''' </summary>
    Public Sub UpdateUPKey(strCode As String)
        SetNewKeys()
        strCode = AES_Encrypt(strCode, "PLACEHOLDER_PASSPHRASE")

        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\JalveZa\YT", "UP", strCode)
        My.Computer.Registry.CurrentUser.Close()
    End Sub

    ''' <summary>
    ''' Returns UP still encrypted, and its "Nothing" default is the plain word, not its ciphertext.
    ''' </summary>
    Public Function GetUPKey()
        Dim strP As Object
        strP = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\JalveZa\YT", "UP", "Nothing")
        Return strP
    End Function

#End Region

#Region "Version"
    Public Function GetVersionKey()
        Dim strVersion As Object
        strVersion = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\JalveZa\YT", "Version", "2.0.0.0")
        Return strVersion
    End Function

    Public Sub UpdateVersionKey()
        SetNewKeys()
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim ver As Version = asm.GetName().Version
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\JalveZa\YT", "Version", ver)
        My.Computer.Registry.CurrentUser.Close()
    End Sub

#End Region

#Region "Check Keys Against Stored"
    ''' <summary>
    ''' Encrypts the plain P value again and compares it with the stored UP. After UpdateTrialKey(c)
    ''' and UpdateUPKey(c) are called with the same c, this returns True. With the first-run
    ''' defaults, P is "Trial" while UP encrypts "Nothing", so it returns False.
    ''' </summary>
    Public Function CheckKeysMatch() As Boolean
        Dim GenRegP = GetTrialKey()
        Dim GetRegUP = GetUPKey()
        ' The comparison can succeed because ECB with a fixed key uses no IV, so equal plain text
        ' always gives equal Base64.
        GenRegP = AES_Encrypt(GenRegP, "PLACEHOLDER_PASSPHRASE")

        Return IIf(GenRegP = GetRegUP, True, False)

    End Function

    ''' <summary>
    ''' Builds a 32-byte key from the MD5 hash of pass, encrypts the ASCII bytes of input in ECB
    ''' mode and returns Base64. With the default padding, "Trial" fills one 16-byte block, which
    ''' gives 24 Base64 characters. On any exception, the empty Catch ends the function without a
    ''' Return, so it yields Nothing.
    ''' </summary>
    Public Function AES_Encrypt(ByVal input As String, ByVal pass As String) As String
        Dim AES As New RijndaelManaged
        Dim Hash_AES As New MD5CryptoServiceProvider
        Dim encrypted As String = ""

        Try
            Dim hash(31) As Byte
            Dim temp As Byte() = Hash_AES.ComputeHash(ASCIIEncoding.ASCII.GetBytes(pass))
            Array.Copy(temp, 0, hash, 0, 16)
            ' This copy starts at index 15, so byte 15 is overwritten with the hash's first byte
            ' and byte 31 stays zero.
            Array.Copy(temp, 0, hash, 15, 16)
            AES.Key = hash
            AES.Mode = CipherMode.ECB
            Dim DESEncrypter As ICryptoTransform = AES.CreateEncryptor
            Dim Buffer As Byte() = ASCIIEncoding.ASCII.GetBytes(input)
            encrypted = Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
            Return encrypted
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Reverses AES_Encrypt with the same key. A wrong pass or malformed Base64 throws inside the
    ''' Try, and the function then returns Nothing.
    ''' </summary>
    Public Function AES_Decrypt(ByVal input As String, ByVal pass As String) As String
        Dim AES As New RijndaelManaged
        Dim Hash_AES As New MD5CryptoServiceProvider
        Dim decrypted As String = ""
        Try
            Dim hash(31) As Byte
            Dim temp As Byte() = Hash_AES.ComputeHash(ASCIIEncoding.ASCII.GetBytes(pass))
            Array.Copy(temp, 0, hash, 0, 16)
            Array.Copy(temp, 0, hash, 15, 16)
            AES.Key = hash
            AES.Mode = CipherMode.ECB
            Dim DESDecrypter As ICryptoTransform = AES.CreateDecryptor
            Dim Buffer As Byte() = Convert.FromBase64String(input)
            decrypted = ASCIIEncoding.ASCII.GetString(DESDecrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
            Return decrypted
        Catch
        End Try
    End Function
#End Region

End Module
