Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class Sessao
    ''' <summary>
    ''' These private fields are filled either by Login, from its arguments and the server reply, or
    ''' by SplitSession, from a decrypted token.
    ''' </summary>
    Private sIP As String
    Private sSenha As String
    ''' <summary>
    ''' BuildSessionID seals sSessionID and dtValidade into the token, and SplitSession recovers
    ''' them from it. uofInvoke sends sSessionID with every call.
    ''' </summary>
    Private sSessionID As String
    Private dtValidade As DateTime

    ''' <summary>
    ''' Callers read these results after a constructor or call. sMsg holds the server message or the
    ''' expiry text. nError is 0 once Login starts, 1 when a token has expired, and the server's
    ''' erroCod on a reported failure. bReturn holds the outcome of the constructor that ran.
    ''' </summary>
    Public sMsg As String
    Public nError As Short
    Public sNome As String
    Public sLogin As String
    Public bReturn As Boolean
    ''' <summary>
    ''' Holds the Base64 token built by BuildSessionID, and it is also the input that RenewSessionId
    ''' decrypts.
    ''' </summary>
    Public sEncryptSessao As String

    '' construtor sem parametros
    Public Sub New()
    End Sub

    '' construtor com parametros
    Public Sub New(ByVal login As String, ByVal senha As String, ByVal ip As String)
        ' The result goes into bReturn because a constructor cannot return a value. Check it
        ' before trusting the other fields.
        bReturn = Me.Login(login, senha, ip)
    End Sub

    ''=============================================================
    ''=== construtor por ID de sessão (reconnect_session)
    ''=============================================================
    Public Sub New(ByVal Identificacao As String)
        ' Rebuilds the login, session ID and expiry from an encrypted token, then asks the server
        ' for the current session. bReturn is False when the token is unreadable, altered or
        ' expired.
        bReturn = Me.RenewSessionId(Identificacao)
    End Sub

    ''=============================================================
    ''=== Login
    ''=============================================================
    Public Function Login(ByVal usuario As String, ByVal senha As String, ByVal ip As String) As Boolean
        '' variaveis
        Dim oReturn As Object
        Dim aParams As ArrayList

        '' iniciando variaveis
        aParams = New ArrayList()

        Me.sIP = ip
        ' sLogin has to be set before uofInvoke runs, because uofInvoke adds it as the login
        ' parameter. The password is sent only in the parameter list built here.
        Me.sLogin = usuario
        Me.sSenha = senha
        Me.nError = 0
        ' Clearing the old session ID and expiry means the login call sends an empty session
        ' parameter. It also means a failed login leaves no usable session behind.
        Me.sSessionID = Nothing
        Me.dtValidade = New DateTime()

        '' montagem do objeto
        aParams.Add(New Parametros("ip", ip))
        aParams.Add(New Parametros("senha", senha))
        aParams.Add(New Parametros("operacao", "login"))

        ''chamada ao fonte php
        oReturn = uofInvoke(aParams)
        Me.sMsg = oReturn.Get("mensagem")
        ' Only falha equal to "S" counts as failure; any other value, including an empty one,
        ' takes the success branch.
        If oReturn.Get("falha") = "S" Then
            Me.nError = oReturn.Get("erroCod")
            Return False
        Else
            Me.sNome = oReturn.Get("nomeUsuario")
            Me.sSessionID = oReturn.Get("session")
            ' The expiry is fixed here at 45 minutes from now. BuildSessionID must run after both
            ' this value and sSessionID are set, because both go into the token.
            Me.dtValidade = DateTime.Now.AddMinutes(45)
            Me.BuildSessionID()
            Return True
        End If
    End Function

    ''=============================================================
    ''=== Renova session id
    ''=============================================================
    Public Function RenewSessionId(ByVal Identificacao As String) As Boolean
        '' variaveis
        Dim oReturn As Object
        Dim aParams As ArrayList
        Dim nDtNow As Long
        Dim nDtvalidade As Long

        '' iniciando variaveis
        aParams = New ArrayList()

        ' Stored first because SplitSession reads the token from this field, not from a parameter.
        sEncryptSessao = Identificacao

        If Not Me.SplitSession Then
            '' nao foi possivel separar os dados..nao deu para descriptografar
            '' nao tem como efetuar essa chamada, pois é invalida
            Return False
        Else
            '' verificando a validade do SessionID
            nDtNow = DateTime.Now.ToBinary
            nDtvalidade = dtValidade.ToBinary
            '' renovando a sessao
            If DateTime.FromBinary(nDtNow) > dtValidade Then
                sMsg = "Sessão expirou!"
                nError = 1
                Return False
            Else
                '' montagem dos parametros
                aParams.Add(New Parametros("operacao", "current_session"))
                ' Only the operation name is added here. uofInvoke appends the login and session
                ' ID that SplitSession has just restored.
                oReturn = uofInvoke(aParams)
                '' renova o sessionID
                Me.sMsg = oReturn.Get("mensagem")
                If oReturn.Get("falha") = "S" Then
                    Me.nError = oReturn.Get("erroCod")
                    Return False
                Else
                    '' pegando o novo sessionID
                    Me.sSessionID = oReturn.Get("session")
                    Return True
                End If
            End If
        End If

    End Function

    ''=============================================================
    ''=== Monta o Stamp Codificado
    ''=============================================================
    Private Function BuildSessionID() As String
        Dim oMD5Hash As MD5 = MD5.Create()
        Dim abData() As Byte
        Dim oStr As StringBuilder

        ' The token plaintext is the login, the binary expiry and the session ID, each followed by
        ' Environment.NewLine, then the 32 uppercase hex digits of their MD5. Splitting it on new
        ' lines therefore gives exactly four fields.
        oStr = New StringBuilder
        oStr.AppendLine(sLogin)
        ' ToBinary keeps both the ticks and the DateTimeKind, so FromBinary in SplitSession gives
        ' back the same local time.
        oStr.AppendLine(dtValidade.ToBinary)
        oStr.AppendLine(sSessionID)

        ''monta o MD5
        abData = oMD5Hash.ComputeHash(Encoding.UTF8.GetBytes(oStr.ToString))
        ' The hex digest is appended to the same builder after the hash was taken, so the MD5
        ' covers only the three lines before it.
        For Each oByte As Byte In abData
            oStr.AppendFormat("{0:X2}", oByte)
        Next
        ''montando o SESSION ID encriptado
        Me.sEncryptSessao = Encrypt(oStr.ToString)

        Return Me.sEncryptSessao

    End Function

    ''=============================================================
    ''=== Separando os dados do sessionID
    ''=============================================================
    Private Function SplitSession() As Boolean
        Dim oStr As String
        Dim aSession() As String
        Dim ndtValidade As Long

        ' An empty result means Decrypt failed, because a real token always holds line breaks and
        ' a hash.
        oStr = Decrypt(Me.sEncryptSessao)
        If oStr = "" Then
            ''nao foi possivel descriptografar o sessionID
            Return False
        Else
            ' A line break inside the login or session ID would shift the fields, and the hash
            ' check would then fail.
            aSession = Split(oStr, Environment.NewLine, -1, CompareMethod.Text)
            ' Length is checked first and OrElse stops there on failure, so HashConfere never
            ' reads past the end of the array.
            If aSession.Length < 4 OrElse Not Me.HashConfere(aSession) Then
                ''conteudo do sessionID nao confere com o stamp
                Return False
            End If
            Me.sLogin = aSession(0)
            ' Long.Parse runs only after the hash has matched, so field 1 is the number that
            ' BuildSessionID wrote.
            ndtValidade = Long.Parse(aSession(1))
            Me.sSessionID = aSession(2)
            '' transformando a data para o formato datetime
            Me.dtValidade = DateTime.FromBinary(ndtValidade)
            Return True
        End If
    End Function

    ''=============================================================
    ''=== Confere o Stamp MD5 dos dados do sessionID
    ''=============================================================
    Private Function HashConfere(ByVal aSession() As String) As Boolean
        Dim oMD5Hash As MD5 = MD5.Create()
        Dim oStr As New StringBuilder
        Dim oHex As New StringBuilder

        ' AppendLine uses Environment.NewLine, the same separator BuildSessionID used and
        ' SplitSession split on. Unchanged fields therefore hash to exactly the same bytes.
        oStr.AppendLine(aSession(0))
        oStr.AppendLine(aSession(1))
        oStr.AppendLine(aSession(2))
        For Each oByte As Byte In oMD5Hash.ComputeHash(Encoding.UTF8.GetBytes(oStr.ToString))
            oHex.AppendFormat("{0:X2}", oByte)
        Next

        ' The comparison is ordinal and the stored digest is uppercase X2 hex, so a lowercase copy
        ' of the same digest would not match.
        Return String.Equals(oHex.ToString, aSession(3), StringComparison.Ordinal)
    End Function

    ''=============================================================
    ''=== Descriptografa
    ''=============================================================
    Private Function Decrypt(ByVal cryptedText As String) As String

        ''=== variaveis
        Dim oRijndael As RijndaelManaged
        Dim oDecryptor As RijndaelManagedTransform
        Dim aByteCrypted() As Byte
        Dim aByteDecrypted() As Byte
        Dim oDecryptStream As MemoryStream
        Dim sDecrypted As String

        ''=== Inicializando variaveis
        oRijndael = New System.Security.Cryptography.RijndaelManaged
        ' Any exception here ends in the Catch and returns an empty string. Causes include bad
        ' Base64, a token shorter than the IV, a chaveSessao key that is not 16, 24 or 32 UTF-8
        ' bytes, and bad padding.
        Try
            aByteCrypted = Convert.FromBase64String(cryptedText)
            ' BlockSize defaults to 128 bits, so the first 16 bytes of the token are the IV and
            ' the rest is ciphertext. For example, a 64-character token decodes to 48 bytes: 16 of
            ' IV and 32 of ciphertext.
            Dim aIV(oRijndael.BlockSize \ 8 - 1) As Byte
            Array.Copy(aByteCrypted, aIV, aIV.Length)
            oRijndael.IV = aIV
            oRijndael.Key = Encoding.UTF8.GetBytes(System.Configuration.ConfigurationManager.AppSettings("chaveSessao"))
            oDecryptor = oRijndael.CreateDecryptor()
            oDecryptStream = New MemoryStream(aByteCrypted, aIV.Length, aByteCrypted.Length - aIV.Length)
            Dim oCryptoStream As New CryptoStream(oDecryptStream, oDecryptor, CryptoStreamMode.Read)
            Dim oPlainStream As New MemoryStream()
            Dim aBuffer(1023) As Byte
            ' Le os bytes descriptografados no array.
            Dim nRead As Integer = oCryptoStream.Read(aBuffer, 0, aBuffer.Length)
            Do While nRead > 0
                oPlainStream.Write(aBuffer, 0, nRead)
                nRead = oCryptoStream.Read(aBuffer, 0, aBuffer.Length)
            Loop
            aByteDecrypted = oPlainStream.ToArray()
            ' Convert os bytes em String e retorna isso.
            sDecrypted = Encoding.UTF8.GetString(aByteDecrypted)
        Catch ex As Exception
            Debug.Print("ProtoJSON -> Sessao -> Decrypt - Try Error: " & ex.ToString)
            sDecrypted = ""
        End Try

        Return sDecrypted

    End Function

    ''=============================================================
    ''=== Criptografa
    ''=============================================================
    Private Function Encrypt(ByVal plainText As String) As String

        ' variables
        Dim oRijndael As RijndaelManaged
        Dim aByteData() As Byte
        Dim sEncrypted As String
        Dim oEncryptor As RijndaelManagedTransform
        Dim oEncryptStream As MemoryStream

        ' iniciando variaveis
        oRijndael = New System.Security.Cryptography.RijndaelManaged
        oEncryptStream = New MemoryStream()
        ' A fresh random IV on each call makes two tokens for the same data differ. The IV is
        ' written unencrypted in front of the ciphertext, which is where Decrypt expects to find
        ' it.
        oRijndael.GenerateIV()
        ' The chaveSessao setting must encode to 16, 24 or 32 UTF-8 bytes. Unlike in Decrypt,
        ' nothing here catches the exception, so it propagates out of Login.
        oRijndael.Key = Encoding.UTF8.GetBytes(System.Configuration.ConfigurationManager.AppSettings("chaveSessao"))
        oEncryptor = oRijndael.CreateEncryptor()
        oEncryptStream.Write(oRijndael.IV, 0, oRijndael.IV.Length)

        ' Cria um CryptoStream para escrever no    MemoryStream
        Dim oCryptoStream As New CryptoStream(oEncryptStream, oEncryptor, CryptoStreamMode.Write)

        ' Convert o clear text para um array de bytes e criptografa isso no MemoryStream.
        aByteData = Encoding.UTF8.GetBytes(plainText)
        oCryptoStream.Write(aByteData, 0, aByteData.Length)
        ' FlushFinalBlock writes the padded last block. With the default PKCS7 padding, 100 bytes
        ' of text become 112; adding the 16-byte IV gives 128 bytes, or 172 Base64 characters.
        oCryptoStream.FlushFinalBlock()
        ' Convert o criptograma para a String base64 e retorna isso.
        sEncrypted = Convert.ToBase64String(oEncryptStream.ToArray)

        Return sEncrypted

    End Function

    ''=============================================================
    ''=== Procedimento de Invocacao das Funcoes nos Fontes PHP
    ''=============================================================
    Public Function uofInvoke(ByVal params As ArrayList) As Object
        '' log
        Debug.Print("ProtoJSON -> Sessao -> uofInvoke")

        ' The late-bound COM object serves as both request and response. Parameters are added to
        ' it, invoke runs the remote routine, and callers then read fields such as falha and
        ' mensagem from it.
        Dim oReturn As Object

        '' iniciando o objeto de execução 
        oReturn = CreateObject("smart11.ucom_invoke_function")

        '' recuperando as inforemações referentes ao login
        params.Add(New Parametros("login", sLogin))
        ' login and session are appended to the caller's own list, so every call carries the
        ' current sLogin and sSessionID and that list grows by two entries.
        params.Add(New Parametros("session", sSessionID))

        '' montando o objeto
        For Each param As Parametros In params
            oReturn.Add(param.chave, param.valor)
        Next

        '' executando o fonte PHP
        oReturn.invoke("uof_rhp_mobile", "webcomtestes.pbd")

        '' log
        Debug.Print("ProtoJSON -> Sessao -> uofInvoke - falha: " + oReturn.Get("falha"))
        Return oReturn

    End Function

End Class
