' Assembles the service's encryption and HMAC keys, encrypts and decrypts strings with them, and
' generates passwords. JoinSplitSecrets and JoinSplitSecrets_FIPS each pair a share from
' web.config (Secret1, Secret2) with a share from the SystemSettings table (Secret3, Secret4) and
' store the results in the shared EncryptionKey and HMACKey fields. EncryptionKey must hold a key
' before AES_Encrypt or AES_Decrypt is called, and FIPSMode picks the cipher at both ends. In both
' modes ciphertext is stored as cipher bytes followed by the IV. GenerateRandomPassword resets the
' shared character-set fields, builds a password by pattern or by GeneratePassword, and retries
' against a list's strength policy when a list is given.
Imports System.IO
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Text
Imports System.ServiceProcess
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Net.Mail
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Web.Script.Serialization
Imports System.Configuration
Imports Newtonsoft

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

#Region " Split Secrets Methods "

    ''' <summary>
    ''' Rebuilds each key by handing a config share and a database share, one per line, to
    ''' SecretCombiner.Combine. A recovered text containing non-whitespace control characters is not
    ''' stored, so a mismatched pair leaves EncryptionKey or HMACKey holding whatever it held
    ''' before. Nothing here reports that case.
    ''' </summary>
    Public Sub JoinSplitSecrets()
        Dim secret1 As String = ""
        Dim secret2 As String = ""
        Dim secret3Value As String = ""
        Dim secret4Value As String = ""
        Dim strSecretValues As String = ""

        Try
            Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                sqlConnection.Open()

                ' Every row is read and the last row wins. With no rows, Secret3 and Secret4 stay
                ' empty strings and the combine receives an empty second line.
                strSecretValues = "SELECT Secret3, Secret4 FROM [SystemSettings]"
                Dim sqlCommand As New OleDbCommand(strSecretValues, sqlConnection)
                Dim dataReader As OleDbDataReader = sqlCommand.ExecuteReader()
                If dataReader.HasRows Then
                    While dataReader.Read()
                        secret3Value = dataReader("Secret3").ToString()
                        secret4Value = dataReader("Secret4").ToString()
                    End While
                End If
                dataReader.Dispose()
                sqlCommand.Dispose()
            End Using

            Dim xmlDoc As New Xml.XmlDocument
            xmlDoc.Load(strPasswordstatePath & String.Concat("\\web.config"))
            ' The plain appSettings lookup comes first. Only when the key is absent is the file
            ' reopened through ConfigurationManager, on the assumption that the section is
            ' protected.
            Dim xmlNode As Xml.XmlNode = xmlDoc.DocumentElement.SelectSingleNode("/configuration/appSettings/add[@key=""Secret1""]")
            If xmlNode Is Nothing Then
                Dim map As ExeConfigurationFileMap = New ExeConfigurationFileMap()
                map.ExeConfigFilename = strPasswordstatePath & String.Concat("\\web.config")
                Dim config As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None)
                Dim section As ConfigurationSection = config.GetSection("appSettings")
                ' UnprotectSection decrypts only the in-memory Configuration object. Because
                ' config.Save is never called, the file on disk keeps its protected form.
                If section.SectionInformation.IsProtected Then
                    section.SectionInformation.UnprotectSection()
                    Dim xmlSection As New Xml.XmlDocument
                    xmlSection.LoadXml(section.SectionInformation.GetRawXml())
                    ' GetRawXml returns the appSettings element as the document root, so this
                    ' XPath starts at /appSettings rather than /configuration.
                    xmlNode = xmlSection.DocumentElement.SelectSingleNode("/appSettings/add[@key=""Secret1""]")
                    ' The value is lowercased, so differently cased values in the config produce
                    ' identical share text.
                    secret1 = xmlNode.Attributes.GetNamedItem("value").Value.ToString().ToLower()
                Else
                    ' If the key is neither present in plain form nor protected, secret1 stays
                    ' empty and execution continues. The combine then runs with an empty first
                    ' line.
                    EventLog.WriteEntry("Secret1 Encryption Key not found in web.config file.", EventLogEntryType.Error)
                End If
            Else
                secret1 = xmlNode.Attributes.GetNamedItem("value").Value.ToString().ToLower()
            End If

            ' Reuses the document loaded for Secret1 and applies the same fallback to a protected
            ' section.
            xmlNode = xmlDoc.DocumentElement.SelectSingleNode("/configuration/appSettings/add[@key=""Secret2""]")
            If xmlNode Is Nothing Then
                Dim map As ExeConfigurationFileMap = New ExeConfigurationFileMap()
                map.ExeConfigFilename = strPasswordstatePath & String.Concat("\\web.config")
                Dim config As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None)
                Dim section As ConfigurationSection = config.GetSection("appSettings")
                If section.SectionInformation.IsProtected Then
                    section.SectionInformation.UnprotectSection()
                    Dim xmlSection As New Xml.XmlDocument
                    xmlSection.LoadXml(section.SectionInformation.GetRawXml())
                    xmlNode = xmlSection.DocumentElement.SelectSingleNode("/appSettings/add[@key=""Secret2""]")
                    secret2 = xmlNode.Attributes.GetNamedItem("value").Value.ToString().ToLower()
                Else
                    EventLog.WriteEntry("Secret2 Encryption Key not found in web.config file.", EventLogEntryType.Error)
                End If
            Else
                secret2 = xmlNode.Attributes.GetNamedItem("value").Value.ToString().ToLower()
            End If


            ' The encryption key pairs Secret1 (config) with Secret3 (database). The HMAC key
            ' pairs Secret2 with Secret4. Neither source alone holds the material for either key.
            Dim sbEncKey As New StringBuilder
            sbEncKey.AppendLine(secret1)
            sbEncKey.AppendLine(secret3Value)

            Dim combinedEncSecret As Moserware.Security.Cryptography.CombinedSecret = Moserware.Security.Cryptography.SecretCombiner.Combine(sbEncKey.ToString())
            Dim strEncryptionKey As String = combinedEncSecret.RecoveredTextString
            ' Tab, CR and LF count as whitespace and pass this check. Other control characters,
            ' which a wrong combination can produce, block the assignment.
            If Not strEncryptionKey.Any(Function(c) Char.IsControl(c) AndAlso Not Char.IsWhiteSpace(c)) Then
                ' The recovered text becomes the key bytes through ToHexBytes. AES_Encrypt then
                ' requires 32 bytes, because it sets KeySize to 256.
                EncryptionKey = ToHexBytes(strEncryptionKey)
            End If


            Dim sbHMACKey As New StringBuilder
            sbHMACKey.AppendLine(secret2)
            sbHMACKey.AppendLine(secret4Value)

            Dim combinedHMACSecret As Moserware.Security.Cryptography.CombinedSecret = Moserware.Security.Cryptography.SecretCombiner.Combine(sbHMACKey.ToString())
            Dim strHMACKey As String = combinedHMACSecret.RecoveredTextString
            If Not strHMACKey.Any(Function(c) Char.IsControl(c) AndAlso Not Char.IsWhiteSpace(c)) Then
                HMACKey = ToHexBytes(strHMACKey)
            End If


            ' Empties the builders that held the share text and drops the references to the
            ' combined results once the keys have been stored.
            If sbEncKey IsNot Nothing Then
                sbEncKey.Clear()
                sbEncKey = Nothing
            End If
            If sbHMACKey IsNot Nothing Then
                sbHMACKey.Clear()
                sbHMACKey = Nothing
            End If
            If combinedEncSecret IsNot Nothing Then
                combinedEncSecret = Nothing
            End If
            If combinedHMACSecret IsNot Nothing Then
                combinedHMACSecret = Nothing
            End If
        Catch ex As Exception
            ' Errors are written to the event log only when strVersion is non-empty, and are never
            ' rethrown. Callers therefore cannot tell that the keys were left unchanged.
            If strVersion <> "" Then
                EventLog.WriteEntry("An error has occurred executing the call 'JoinSplitSecrets' - " & ex.Message & "&stacktrace=" & ex.StackTrace, System.Diagnostics.EventLogEntryType.Error)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Reads the same four shares as JoinSplitSecrets, but forms each key by plain concatenation
    ''' without SecretCombiner and without the control-character check.
    ''' </summary>
    Public Sub JoinSplitSecrets_FIPS()

        Dim strNewSecret1 As String = ""
        Dim strNewSecret2 As String = ""
        Dim secret3Value As String = ""
        Dim secret1 As String = ""
        Dim secret2 As String = ""
        Dim secret4Value As String = ""
        Dim sqlStr As String = ""

        Try
            Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                sqlConnection.Open()

                sqlStr = "SELECT Secret3, Secret4 FROM [SystemSettings]"
                Dim sqlCommand As New OleDbCommand(sqlStr, sqlConnection)
                Dim dataReader As OleDbDataReader = sqlCommand.ExecuteReader()
                If dataReader.HasRows Then
                    While dataReader.Read()
                        secret3Value = dataReader("Secret3").ToString()
                        secret4Value = dataReader("Secret4").ToString()
                    End While
                End If
                dataReader.Dispose()
                sqlCommand.Dispose()
            End Using


            Dim xmlDoc As New Xml.XmlDocument
            xmlDoc.Load(strPasswordstatePath & String.Concat("\\web.config"))
            Dim xmlNode As Xml.XmlNode = xmlDoc.DocumentElement.SelectSingleNode("/configuration/appSettings/add[@key=""Secret1""]")
            If xmlNode Is Nothing Then
                Dim map As ExeConfigurationFileMap = New ExeConfigurationFileMap()
                map.ExeConfigFilename = strPasswordstatePath & String.Concat("\\web.config")
                Dim config As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None)
                Dim section As ConfigurationSection = config.GetSection("appSettings")
                If section.SectionInformation.IsProtected Then
                    section.SectionInformation.UnprotectSection()
                    Dim xmlSection As New Xml.XmlDocument
                    xmlSection.LoadXml(section.SectionInformation.GetRawXml())
                    xmlNode = xmlSection.DocumentElement.SelectSingleNode("/appSettings/add[@key=""Secret1""]")
                    secret1 = xmlNode.Attributes.GetNamedItem("value").Value.ToString().ToLower()
                Else
                    EventLog.WriteEntry("Secret1 Encryption Key not found in web.config file.", EventLogEntryType.Error)
                End If
            Else
                secret1 = xmlNode.Attributes.GetNamedItem("value").Value.ToString().ToLower()
            End If

            xmlNode = xmlDoc.DocumentElement.SelectSingleNode("/configuration/appSettings/add[@key=""Secret2""]")
            If xmlNode Is Nothing Then
                Dim map As ExeConfigurationFileMap = New ExeConfigurationFileMap()
                map.ExeConfigFilename = strPasswordstatePath & String.Concat("\\web.config")
                Dim config As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None)
                Dim section As ConfigurationSection = config.GetSection("appSettings")
                If section.SectionInformation.IsProtected Then
                    section.SectionInformation.UnprotectSection()
                    Dim xmlSection As New Xml.XmlDocument
                    xmlSection.LoadXml(section.SectionInformation.GetRawXml())
                    xmlNode = xmlSection.DocumentElement.SelectSingleNode("/appSettings/add[@key=""Secret2""]")
                    secret2 = xmlNode.Attributes.GetNamedItem("value").Value.ToString().ToLower()
                Else
                    EventLog.WriteEntry("Secret2 Encryption Key not found in web.config file.", EventLogEntryType.Error)
                End If
            Else
                secret2 = xmlNode.Attributes.GetNamedItem("value").Value.ToString().ToLower()
            End If


            ' The config share comes first and the database share second. For example, secret1
            ' "ab" and secret3 "cd" give "abcd" before ToHexBytes. Swapping the order would
            ' produce a different key.
            strNewSecret1 = secret1 & secret3Value
            EncryptionKey = ToHexBytes(strNewSecret1)

            strNewSecret2 = secret2 & secret4Value
            HMACKey = ToHexBytes(strNewSecret2)
        Catch ex As Exception
            If strVersion <> "" Then
                EventLog.WriteEntry("An error has occurred executing the call 'JoinSplitSecrets' - " & ex.Message & "&stacktrace=" & ex.StackTrace, System.Diagnostics.EventLogEntryType.Error)
            End If
        End Try
    End Sub

#End Region

#Region " AES Encryption Methods "

    ''' <summary>
    ''' Returns ciphertext followed by the IV. Combine receives the cipher bytes first and the IV
    ''' second, and AES_Decrypt reads the IV from the tail, so the two must keep that order.
    ''' </summary>
    Public Function AES_Encrypt(ByVal myString As String) As Byte()
        Dim myAESEncrypted() As Byte = {}

        If FIPSMode = False Then
            Dim myRijndael As RijndaelManaged = New RijndaelManaged()
            ' With BlockSize 256 this is Rijndael with a 32-byte block and a 32-byte IV, not the
            ' 16-byte AES block. Data encrypted in one FIPSMode setting cannot be decrypted in the
            ' other.
            myRijndael.KeySize = 256
            myRijndael.BlockSize = 256
            myRijndael.Key = EncryptionKey
            ' A fresh random IV is generated on every call, so encrypting the same string twice
            ' yields different bytes.
            myRijndael.GenerateIV()

            ' encryptStringToBytes_AES throws ArgumentNullException for an empty string, so
            ' AES_Encrypt("") fails in this branch. The FIPS branch instead returns one 16-byte
            ' padding block plus the IV.
            myAESEncrypted = encryptStringToBytes_AES(myString, myRijndael.Key, myRijndael.IV)
            myAESEncrypted = Combine(myAESEncrypted, myRijndael.IV)

            myRijndael.Dispose()
            myRijndael = Nothing
        Else
            Dim myRijndael As AesCryptoServiceProvider = New AesCryptoServiceProvider()
            ' Standard AES with a 16-byte block and a 16-byte IV, using CBC and PKCS7 padding.
            ' AES_Decrypt's FIPS branch sets the same mode and padding.
            myRijndael.BlockSize = 128
            myRijndael.KeySize = 256
            myRijndael.Key = EncryptionKey
            myRijndael.GenerateIV()
            myRijndael.Mode = CipherMode.CBC
            myRijndael.Padding = PaddingMode.PKCS7

            ' Plaintext is encoded with Encoding.Default here, and AES_Decrypt's FIPS branch
            ' decodes with the same encoding. The non-FIPS path uses the StreamWriter and
            ' StreamReader default encoding instead.
            Dim myByteArray As Byte() = Encoding.Default.GetBytes(myString)

            Using Encryptor As ICryptoTransform = myRijndael.CreateEncryptor()
                Dim encryptedBytes As Byte() = Encryptor.TransformFinalBlock(myByteArray, 0, myByteArray.Length)
                encryptedBytes = Combine(encryptedBytes, myRijndael.IV)
                myAESEncrypted = encryptedBytes
            End Using

            myRijndael.Dispose()
            myRijndael = Nothing
        End If

        Return myAESEncrypted
    End Function

    ''' <summary>
    ''' Reverses AES_Encrypt by splitting the trailing IV off the input. The split is done on the
    ''' Encoding.Default string form, and both parts are then re-encoded to bytes. Input whose
    ''' string form is empty returns "".
    ''' </summary>
    Public Function AES_Decrypt(ByVal myByte() As Byte) As String
        Dim strDecrypted As String = ""
        Dim tmpString As String = ""

        If Encoding.Default.GetString(myByte) <> "" Then

            If FIPSMode = False Then
                Dim myRijndael As RijndaelManaged = New RijndaelManaged()
                myRijndael.KeySize = 256
                myRijndael.BlockSize = 256

                Dim byteAsString As String = Encoding.Default.GetString(myByte)
                ' For example, a one-block non-FIPS value is 64 bytes: the first 32 are ciphertext
                ' and the last 32 are the IV. Input shorter than 32 characters makes Left receive
                ' a negative length, which throws ArgumentException.
                Dim textIV As String = Right(byteAsString, 32)
                Dim textWithoutIV As String = Left(byteAsString, byteAsString.Length - 32)

                Dim amyByte() As Byte
                amyByte = Encoding.Default.GetBytes(textWithoutIV)

                myRijndael.Key = EncryptionKey
                myRijndael.IV = Encoding.Default.GetBytes(textIV)

                ' decryptStringFromBytes_AES has no Catch, so a wrong key or corrupt input
                ' surfaces to the caller as an exception rather than as an empty string.
                strDecrypted = decryptStringFromBytes_AES(amyByte, myRijndael.Key, myRijndael.IV)

                myRijndael.Dispose()
                myRijndael = Nothing
                amyByte = Nothing
                byteAsString = Nothing
                textIV = Nothing
            Else
                Dim myRijndael As AesCryptoServiceProvider = New AesCryptoServiceProvider()
                myRijndael.BlockSize = 128
                myRijndael.KeySize = 256
                myRijndael.Key = EncryptionKey
                myRijndael.Mode = CipherMode.CBC
                myRijndael.Padding = PaddingMode.PKCS7

                Dim byteAsString As String = Encoding.Default.GetString(myByte)
                ' For example, a 16-character plaintext encrypts to 32 bytes because PKCS7 adds a
                ' full block. Appending the IV gives 48 bytes, and the last 16 are taken back
                ' here.
                Dim textIV As String = Right(byteAsString, 16)
                myRijndael.IV = Encoding.Default.GetBytes(textIV)

                Dim textWithoutIV As String = Left(byteAsString, byteAsString.Length - 16)
                myByte = Encoding.Default.GetBytes(textWithoutIV)

                Using Decryptor As ICryptoTransform = myRijndael.CreateDecryptor()
                    ' TransformFinalBlock removes the PKCS7 padding and throws
                    ' CryptographicException when the key or the IV does not match. That exception
                    ' is not caught here.
                    Dim plainTextBytes() As Byte = Decryptor.TransformFinalBlock(myByte, 0, myByte.Length)
                    strDecrypted = Encoding.Default.GetString(plainTextBytes)
                    plainTextBytes = Nothing
                End Using

                myRijndael.Dispose()
                myRijndael = Nothing
                myByte = Nothing
                byteAsString = Nothing
                textIV = Nothing
            End If
        End If

        Return strDecrypted
    End Function

    ''' <summary>
    ''' Encrypts with 256-bit-block Rijndael through a StreamWriter over a CryptoStream over a
    ''' MemoryStream. An empty plainText is rejected with ArgumentNullException just as Nothing is.
    ''' </summary>
    Public Function encryptStringToBytes_AES(ByVal plainText As String, ByVal Key() As Byte, ByVal IV() As Byte) As Byte()

        ' Check arguments.
        If plainText Is Nothing OrElse plainText.Length <= 0 Then
            Throw New ArgumentNullException("plainText")
        End If
        ' Check arguments.
        If Key Is Nothing OrElse Key.Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If
        If IV Is Nothing OrElse IV.Length <= 0 Then
            Throw New ArgumentNullException("IV")
        End If
        ' Declare streams for encryption.
        Dim msEncrypt As MemoryStream = Nothing
        Dim csEncrypt As CryptoStream = Nothing
        Dim swEncrypt As StreamWriter = Nothing

        ' Declare the RijndaelManaged object
        ' used to encrypt the data.
        Dim aesAlg As RijndaelManaged = Nothing
        ' Declare the byte array used to hold encrypted data.
        Dim encrypted() As Byte = Nothing

        Try
            ' Create a RijndaelManaged object with the specified key and IV.
            aesAlg = New RijndaelManaged()
            aesAlg.KeySize = 256
            aesAlg.BlockSize = 256
            ' Key and IV must each be 32 bytes to fit KeySize and BlockSize 256. Rijndael throws
            ' CryptographicException for other lengths.
            aesAlg.Key = Key
            aesAlg.IV = IV

            ' Create an encryptor to perform the stream transform.
            Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)

            ' Create the streams used for encryption.

            msEncrypt = New MemoryStream()
            csEncrypt = New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
            swEncrypt = New StreamWriter(csEncrypt)
            'Write all data to the stream.
            swEncrypt.Write(plainText)
        Finally

            ' Clean things up.

            ' Close the streams.
            If swEncrypt IsNot Nothing Then
                ' Closing the writer first flushes it and closes the CryptoStream, which writes
                ' the final padded block. Reading the MemoryStream before that would miss the last
                ' block, and ToArray still works after the stream is closed.
                swEncrypt.Close()
                swEncrypt.Dispose()
            End If
            If csEncrypt IsNot Nothing Then
                csEncrypt.Close()
                csEncrypt.Dispose()
            End If
            If msEncrypt IsNot Nothing Then
                msEncrypt.Close()
                msEncrypt.Dispose()
            End If
            ' Clear the RijndaelManaged object.
            If aesAlg IsNot Nothing Then
                aesAlg.Clear()
                aesAlg.Dispose()
            End If
        End Try

        ' Return the encrypted bytes from the memory stream.
        Return msEncrypt.ToArray()

    End Function

    ''' <summary>
    ''' Mirrors encryptStringToBytes_AES with the same 32-byte key and IV rules. The decrypted bytes
    ''' are read back through a StreamReader, matching the StreamWriter used for encryption.
    ''' </summary>
    Public Function decryptStringFromBytes_AES(ByVal cipherText() As Byte, ByVal Key() As Byte, ByVal IV() As Byte) As String
        ' Check arguments.
        If cipherText Is Nothing OrElse cipherText.Length <= 0 Then
            Throw New ArgumentNullException("cipherText")
        End If
        If Key Is Nothing OrElse Key.Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If
        If IV Is Nothing OrElse IV.Length <= 0 Then
            Throw New ArgumentNullException("IV")
        End If
        ' Declare the streams used to decrypt to string and decrypt to bytes.
        Dim msDecrypt As MemoryStream = Nothing
        Dim csDecrypt As CryptoStream = Nothing
        Dim srDecrypt As StreamReader = Nothing

        ' Declare the RijndaelManaged object used to decrypt the data.
        Dim aesAlg As RijndaelManaged = Nothing
        ' Declare the string used to hold the decrypted text.
        Dim plaintext As String = Nothing

        Try
            ' Create a RijndaelManaged object with the specified key and IV.
            aesAlg = New RijndaelManaged()
            aesAlg.KeySize = 256
            aesAlg.BlockSize = 256
            aesAlg.Key = Key
            aesAlg.IV = IV

            ' Create a decryptor to perform the stream transform.
            Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)
            ' Create the streams used for decryption.

            msDecrypt = New MemoryStream(cipherText)
            csDecrypt = New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
            srDecrypt = New StreamReader(csDecrypt)
            ' Read the decrypted bytes from the decrypting stream and place them in a string.
            plaintext = srDecrypt.ReadToEnd()
        Finally

            ' Clean things up.
            If srDecrypt IsNot Nothing Then
                srDecrypt.Close()
                srDecrypt.Dispose()
            End If
            If csDecrypt IsNot Nothing Then
                csDecrypt.Close()
                csDecrypt.Dispose()
            End If
            If msDecrypt IsNot Nothing Then
                msDecrypt.Close()
                msDecrypt.Dispose()
            End If
            ' Clear the RijndaelManaged object.
            If aesAlg IsNot Nothing Then
                aesAlg.Clear()
                aesAlg.Dispose()
            End If
        End Try

        ' Reached only on success. A padding or key error propagates after the Finally block has
        ' closed the streams and cleared aesAlg.
        Return plaintext

    End Function

#End Region

#Region " XOR Encryption Methods "

    ''' <summary>
    ''' Each pair of hex digits is parsed with Val("&amp;H..") into a code and XORed with a key
    ''' character. For example, key "AB" and data "03": position 1 uses key index (1 Mod 2)+1 = 2,
    ''' 'B' = 66, and 3 Xor 66 = 65 gives "A".
    ''' </summary>
    Public Function XORDecryption(ByVal CodeKey As String, ByVal DataIn As String) As String
        Dim lonDataPtr As Long
        Dim strDataOut As String = ""
        Dim intXOREDByte As Integer
        Dim intCodeKeyByte As Integer
        For lonDataPtr = 1 To Len(DataIn) / 2
            intXOREDByte = CInt(Val("&H" & Mid$(DataIn, 2 * lonDataPtr - 1, 2)))
            ' The key index formula must match XOREncryption's so that each position uses the same
            ' key character. An empty CodeKey makes Mod divide by zero and throw whenever DataIn
            ' is non-empty.
            intCodeKeyByte = Asc(Mid$(CodeKey, lonDataPtr Mod Len(CodeKey) + 1, 1))
            strDataOut = strDataOut & Chr(intXOREDByte Xor intCodeKeyByte)
        Next lonDataPtr
        Return strDataOut
    End Function

    ''' <summary>
    ''' Produces two hex digits per input character. For example, "A" (65) with key "AB" uses 'B'
    ''' (66) at position 1: 65 Xor 66 = 3, which is padded to "03".
    ''' </summary>
    Public Function XOREncryption(ByVal CodeKey As String, ByVal DataIn As String) As String
        Dim lonDataPtr As Long
        Dim strDataOut As String = ""
        Dim strByte As String
        Dim intXOREDByte, intDataInByte, intCodeKeyByte As Integer

        ' An empty DataIn skips the loop and returns "".
        For lonDataPtr = 1 To Len(DataIn)
            intDataInByte = Asc(Mid$(DataIn, lonDataPtr, 1))
            intCodeKeyByte = Asc(Mid$(CodeKey, lonDataPtr Mod Len(CodeKey) + 1, 1))
            intXOREDByte = intDataInByte Xor intCodeKeyByte
            strByte = Hex$(intXOREDByte)

            ' Hexadecimal reprsentation of each bit of encrypted data
            ' is always two bytes so add a leading zero for single
            ' byte conversions for each bit
            If Len(strByte) = 1 Then
                strByte = "0" & strByte
            End If

            strDataOut = strDataOut & strByte
        Next lonDataPtr

        Return strDataOut
    End Function

#End Region

#Region " Password Generation Methods "

    ''' <summary>
    ''' Generates one password from the given options. When PasswordListID is non-zero, it
    ''' regenerates until the list's strength policy is met or the retry budget runs out.
    ''' </summary>
    Public Function GenerateRandomPassword(ByVal IncludeAlphaSpecial As Boolean, ByVal IncludeWordPhrases As Boolean, ByVal minLength As Integer, ByVal maxLength As Integer, ByVal lowerCaseChars As Boolean, ByVal upperCaseChars As Boolean, ByVal numericChars As Boolean, ByVal higherAlphaRatio As Boolean, ByVal ambiguousChars As Boolean, ByVal specialChars As Boolean, ByVal specialCharsText As String, ByVal bracketChars As Boolean, ByVal bracketCharsText As String, ByVal NumberOfWords As Integer, ByVal MaxWordLength As Integer, ByVal PrefixAppend As String, ByVal SeparateWords As String, ByVal PasswordListID As Integer, ByVal PG_ExcludeChars As String, ByVal GeneratePattern As Boolean, ByVal Pattern As String) As String

        DEFAULT_MIN_PASSWORD_LENGTH = 8
        DEFAULT_MAX_PASSWORD_LENGTH = 10
        PASSWORD_CHARS_LCASE = "abcdefghijkmnpqrstuvwxyz"
        PASSWORD_CHARS_UCASE = "ABCDEFGHJKLMNPQRSTUVWXYZ"
        PASSWORD_CHARS_NUMERIC = "23456789"
        PASSWORD_CHARS_SPECIALCHARS = ""
        PASSWORD_CHARS_AMBIGUOUS_LCASE = "lo"
        PASSWORD_CHARS_AMBIGUOUS_UCASE = "IO"
        PASSWORD_CHARS_AMBIGUOUS_NUMERIC = "01"

        Dim strNewPassword As String = ""
        Dim strSQL As String = ""
        Dim intPasswordStrength As Integer = 0
        Dim dt As New DataTable
        Dim strCalcBase As String = ""
        Dim intPreferredPasswordLength As Integer = 0
        Dim intMinUpper As Integer = 0
        Dim intMinLower As Integer = 0
        Dim intMinNumeric As Integer = 0
        Dim intMinSpecial As Integer = 0
        Dim intPasswordStrengthCompliance As Integer = 0
        Dim booRequiresUpperAndLower As Boolean = False

        dt = New DataTable
        dt.Columns.Add("Word")

        PASSWORD_CHARS_LCASE = "abcdefghijkmnpqrstuvwxyz"
        PASSWORD_CHARS_UCASE = "ABCDEFGHJKLMNPQRSTUVWXYZ"

        ' The special set is taken from the caller's text, with the bracket text appended when
        ' bracketChars is set.
        If bracketChars = True Then
            PASSWORD_CHARS_SPECIALCHARS = specialCharsText & bracketCharsText
        Else
            PASSWORD_CHARS_SPECIALCHARS = specialCharsText
        End If

        ' Digits are removed from the numeric set, characters equal to their uppercase form from
        ' the upper set, and all others from the lower set. A symbol such as "#" goes to the
        ' upper-set branch and changes nothing, so this loop never trims the special set. For
        ' example, "a5K" removes 'a', '5' and 'K'.
        For Each myChar As String In PG_ExcludeChars
            Dim test1 As Integer
            If Integer.TryParse(myChar, test1) Then
                PASSWORD_CHARS_NUMERIC = PASSWORD_CHARS_NUMERIC.Replace(myChar, "")
            Else
                If myChar = myChar.ToUpper() Then
                    PASSWORD_CHARS_UCASE = PASSWORD_CHARS_UCASE.Replace(myChar, "")
                Else
                    PASSWORD_CHARS_LCASE = PASSWORD_CHARS_LCASE.Replace(myChar, "")
                End If
            End If
        Next

        ' Without word phrases dt stays an empty table with a single Word column, and it is still
        ' passed to GeneratePassword.
        If IncludeWordPhrases = True Then
            Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                sqlConnection.Open()

                ' Get list of words from dictionary
                strSQL = "SELECT * "
                strSQL &= "FROM [WordDictionary] "
                strSQL &= "WHERE Len(Word) <= " & MaxWordLength
                Dim sqlCommand As New OleDbCommand(strSQL, sqlConnection)
                Dim dataReader As OleDbDataReader = sqlCommand.ExecuteReader()
                If dataReader.HasRows Then
                    Do While dataReader.Read()
                        dt.Rows.Add(dataReader("Word"))
                    Loop
                End If
                dataReader.Dispose()
                sqlCommand.Dispose()
            End Using
        End If


        ' A PasswordListID of 0 means no policy applies: one password is generated and its
        ' strength is not checked.
        If PasswordListID = 0 Then
            If GeneratePattern = True Then
                Dim strNewPWTemp As String = ""
                ' Only lowercase l, u, n and s in Pattern trigger a call. Any other character,
                ' including uppercase letters, is skipped. For example, "lluns" produces five
                ' appended pieces in that order.
                For Each c As Char In Pattern.ToCharArray()
                    If c = "l" Then
                        strNewPWTemp &= GeneratePasswordFromPattern("l")
                    End If
                    If c = "u" Then
                        strNewPWTemp &= GeneratePasswordFromPattern("u")
                    End If
                    If c = "n" Then
                        strNewPWTemp &= GeneratePasswordFromPattern("n")
                    End If
                    If c = "s" Then
                        strNewPWTemp &= GeneratePasswordFromPattern("s")
                    End If
                Next

                strNewPassword = strNewPWTemp
            Else
                strNewPassword = GeneratePassword(IncludeAlphaSpecial, IncludeWordPhrases, minLength, maxLength, lowerCaseChars, upperCaseChars, numericChars, higherAlphaRatio, ambiguousChars, specialChars, specialCharsText, bracketChars, bracketCharsText, NumberOfWords, MaxWordLength, PrefixAppend, SeparateWords, dt)
            End If
        Else
            Dim intCounter As Integer = 0
            ' The counter runs from 0 through the retry value inclusive, so a value of 3 allows up
            ' to 4 attempts. If every attempt falls short, the last password generated is returned
            ' anyway.
            Dim intComplianceRetries As Integer = intPasswordGenComplianceRetries

            Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                sqlConnection.Open()

                strSQL = "SELECT * FROM [PasswordStrengthPolicies] "
                strSQL &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordStrengthPolicyID = PasswordStrengthPolicies.PasswordStrengthPolicyID "
                strSQL &= "WHERE PasswordLists.PasswordListID = ?"

                Dim sqlCommand As New OleDbCommand(strSQL, sqlConnection)
                sqlCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)
                Dim dataReader As OleDbDataReader = sqlCommand.ExecuteReader()
                ' With no matching list row, the threshold and minimums stay 0 and strCalcBase
                ' stays "". The first password whose getPasswordStrength score is 0 or more is
                ' then accepted.
                If dataReader.HasRows Then
                    Do While dataReader.Read()
                        ' These are implicit conversions, so a NULL column value throws
                        ' InvalidCastException out of this method.
                        intPasswordStrengthCompliance = dataReader("PasswordStrengthCompliance")
                        strCalcBase = dataReader("CalculationWeightings")
                        intPreferredPasswordLength = dataReader("PreferredPasswordLength")
                        intMinLower = dataReader("MinimumLowerCaseCharacters")
                        intMinNumeric = dataReader("MinimumNumericCharacters")
                        intMinSpecial = dataReader("MinimumSymbolCharacters")
                        intMinUpper = dataReader("MinimumUpperCaseCharacters")
                        booRequiresUpperAndLower = dataReader("RequiresUpperAndLowerCase")
                    Loop
                End If
                dataReader.Dispose()
            End Using


            ' loop until we get a compliant password
            While intCounter <= intComplianceRetries
                If GeneratePattern = True Then
                    Dim strNewPWTemp As String = ""
                    For Each c As Char In Pattern.ToCharArray()
                        If c = "l" Then
                            strNewPWTemp &= GeneratePasswordFromPattern("l")
                        End If
                        If c = "u" Then
                            strNewPWTemp &= GeneratePasswordFromPattern("u")
                        End If
                        If c = "n" Then
                            strNewPWTemp &= GeneratePasswordFromPattern("n")
                        End If
                        If c = "s" Then
                            strNewPWTemp &= GeneratePasswordFromPattern("s")
                        End If
                    Next

                    strNewPassword = strNewPWTemp
                Else
                    strNewPassword = GeneratePassword(IncludeAlphaSpecial, IncludeWordPhrases, minLength, maxLength, lowerCaseChars, upperCaseChars, numericChars, higherAlphaRatio, ambiguousChars, specialChars, specialCharsText, bracketChars, bracketCharsText, NumberOfWords, MaxWordLength, PrefixAppend, SeparateWords, dt)
                End If

                ' Scores the candidate against the list policy's weightings and per-class
                ' minimums. The score is compared with the policy's compliance threshold.
                intPasswordStrength = getPasswordStrength(strNewPassword, strCalcBase, intPreferredPasswordLength, intMinLower,
                                                          intMinNumeric, intMinSpecial, intMinUpper, booRequiresUpperAndLower)

                'Exit While statement if we have a compliant password
                If intPasswordStrength >= intPasswordStrengthCompliance Then
                    Exit While
                End If

                intCounter += 1
            End While
        End If

        ' Releases the word table before returning.
        dt = Nothing

        Return strNewPassword

    End Function

#End Region

End Class
