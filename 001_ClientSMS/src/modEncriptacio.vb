Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Imports System.Convert

Module modEncriptacio
    Private Const TamanyClau As Integer = 24
    Private Const CaracterPerOmplir As Char = "X"

    Private IVBytes As Byte() = {121, 241, 10, 1, 132, 74, 11, 39, _
     255, 91, 45, 78, 14, 211, 22, 62}

    Public Function EncriptaString128(ByVal Entrada As String, _
     ByVal Clau As String) As String
        '
        ' Aquesta funció encripta una cadena arbitraria
        ' amb una clau donada. Emplea l'algorisme Tripe DES
        '
        Dim MemStream As MemoryStream
        MemStream = New MemoryStream()
        Dim TripleDes As TripleDESCryptoServiceProvider
        TripleDes = New TripleDESCryptoServiceProvider
        Dim ClauBytes As Byte()
        Dim MissatgeBytes As Byte()

        Try
            ' Ens assegurem que la cadena d'intrada no conté
            ' els caràcters condicionals del null (#0)
            Entrada = Entrada.Replace(Chr(0), String.Empty)
            ' Convertir el text a encriptar a bytes
            MissatgeBytes = Encoding.UTF8.GetBytes(Entrada)
            ' Convertir la contrasenya a una clau
            ClauBytes = ConvertirClauABytes(Clau)
            ' Definir un stream criptogràfic per encriptar
            ' amb la funció de transformació Triple DES
            Dim Encriptador As CryptoStream
            Encriptador = New CryptoStream(MemStream, _
             TripleDes.CreateEncryptor(ClauBytes, IVBytes), _
             CryptoStreamMode.Write)
            ' Escriu el missatge xifrat al Crypto stream
            Encriptador.Write(MissatgeBytes, 0, MissatgeBytes.Length)
            Encriptador.FlushFinalBlock()
            ' Capturar el missatge encriptat dins d'un MemoryStream
            Dim EncriptatBytes As Byte() = MemStream.ToArray()
            ' Tancar el stream de memòria (MemoryStream)
            MemStream.Close()
            ' Tancar el stream criptogràfic (CryptoStream)
            Encriptador.Close()
            ' Tornar el text encriptat, codificat de bytes a Base64
            EncriptaString128 = Convert.ToBase64String(EncriptatBytes)
        Catch excep As Exception
            ' Si hi ha un error, retornar el missatge
            EncriptaString128 = String.Format("ERROR - {0}", _
             excep.Message)
        End Try
    End Function

    Public Function DesencriptaString128(ByVal Entrada As String, _
     ByVal Clau As String) As String
        '
        ' Aquesta funció desencripta una cadena 
        ' prèviament encriptada amb el mètode
        ' EncriptaString128, amb la mateixa clau
        '
        Dim TripleDes As TripleDESCryptoServiceProvider
        TripleDes = New TripleDESCryptoServiceProvider()
        Dim MissatgeBytes As Byte()
        Dim ClauBytes As Byte()

        Try
            ' Tornar la cadena encriptada a una taula
            ' de bytes. Pot ber-hi codificació UUEncoded
            ' o bé descodificació BASE 64.
            MissatgeBytes = Convert.FromBase64String(Entrada)
            ' Obtenir la clau
            ClauBytes = ConvertirClauABytes(Clau)
            ' Declarar una variable on desar la clau
            ' desencriptada, que durà la mateixa mida que
            ' la instància encriptada originàriament
            Dim PerDesencriptar(MissatgeBytes.Length) As Byte
            Dim Desencriptador As CryptoStream
            ' Definir un MemoryStream on posar el missatge 
            ' a desencriptar
            Dim MemStream As MemoryStream
            MemStream = New MemoryStream(MissatgeBytes)

            ' Desencripta utilitzant un Crypto Stream
            ' pel mètode de transformació TripleDES,
            ' i les dades desencriptades les llegeix
            ' amb el mètode Read.
            Desencriptador = New CryptoStream(MemStream, _
             TripleDes.CreateDecryptor(ClauBytes, IVBytes), _
             CryptoStreamMode.Read)
            Desencriptador.Read(PerDesencriptar, 0, _
             PerDesencriptar.Length)
            MemStream.Close()
            Desencriptador.Close()
            ' Tornar les dades codificades en ANSI
            ' El CrytoStream.Read() torna dades coificades
            ' en ANSI, i nosaltres les desem en format UTF-8
            DesencriptaString128 = Encoding.UTF8.GetString( _
            PerDesencriptar).Replace(Chr(0), String.Empty)
        Catch excep As Exception
            ' Si hi ha qualsevol error tornar el missatge
            DesencriptaString128 = _
             String.Format("ERROR - {0}", excep.Message)
        End Try
    End Function

    Public Function CalculaHash(ByVal Entrada As String) As String
        ' Aquesta funció calcula un valor únic HASH en format
        ' de cadena alfa-numèrica, emprant l'algorisme Secure
        ' Hash Algorithm v.1 (SHA-1)
        '
        Dim hexval As String
        Dim i As Integer
        CalculaHash = ""
        Dim SHAAlgorisme As SHA1
        SHAAlgorisme = New SHA1CryptoServiceProvider
        Dim Bytes As Byte()
        Dim HashBytes As Byte()
        ' Convertir les dades d'entrada a bytes
        Bytes = Encoding.UTF8.GetBytes(Entrada)
        ' Calcular el valor hash
        HashBytes = SHAAlgorisme.ComputeHash(Bytes)
        ' Convertir els bytes a text
        For i = 0 To UBound(HashBytes)
            ' Convertir a hex
            hexval = "00" + Hex(HashBytes(i))
            hexval = Right(hexval, 2)
            CalculaHash = CalculaHash & hexval
        Next
    End Function

    Private Function ConvertirClauABytes(ByVal Clau As String) As Byte()
        ' Aquesta funció converteix una clau establerta
        ' pel seu ús com Clau Triple Data Encryption Standard,
        ' de 24 bytes
        '
        Dim TamanyActual As Integer
        Try
            ' La clau ha de ser de 24 bytes de llargada
            TamanyActual = Encoding.UTF8.GetByteCount(Clau)
            If TamanyActual <= 8 Then
                ' Amb 8 bytes o menys, les dues últimes parts de
                ' 8 bytes serien iguals i Triple DES rebutjaria
                ' la clau per feble: la del mig es completa amb Z.
                Clau = Clau & StrDup(8 - TamanyActual, CaracterPerOmplir) & StrDup(8, "Z"c)
                TamanyActual = 16
            End If
            If TamanyActual < TamanyClau Then
                ' Completar la complau amb les X fins
                ' arribar a la llargada idònia.
                Clau = Clau & StrDup( _
                 (TamanyClau - TamanyActual), CaracterPerOmplir)
            End If
            ' La clau desada ha de ser un array de bytes,
            ' de manera que la convertirem, i tallarem
            ' els bytes que n'hi hagi de més del compte
            ConvertirClauABytes = Encoding.UTF8.GetBytes(Clau)
            ReDim Preserve ConvertirClauABytes(TamanyClau - 1)
        Catch excep As Exception
            ' Cas que es produeixi un error, es torna un
            ' array nul
            ConvertirClauABytes = Nothing
        End Try
    End Function
End Module
