''' <summary>
''' Holds the fields of one message and the SMTP settings. Lists are set as ";"-separated strings
''' and kept as arrays until Enviar builds and sends the message.
''' </summary>
Public Class clsEnviarCorreuNet

    ' --------------------------------------------------------------------------
    '  Variables i constants internes 
    ' --------------------------------------------------------------------------
    Private Const Delimitador As String = ";"
    ' Camps d'un missatge de correu
    Private AdrecaFrom As String
    Private NomFrom As String
    Private AdrecaReplyTo As String
    Private NomReplyTo As String
    Private VectorAdrecesDestiTo() As String
    Private VectorNomsDestiTo() As String
    Private VectorAdrecesDestiCC() As String
    Private VectorNomsDestiCC() As String
    Private VectorAdrecesDestiBCC() As String
    Private AssumpteIntern As String
    Private EnHTMLIntern As Boolean
    Private TexteIntern As String
    Private VectorAnnexes() As String
    Private VectorEnllacosHTML() As Net.Mail.LinkedResource
    ' Parametres de connexio amb el servidor SMTP
    Private ServidorSMTPIntern As String
    Private PortSMTPIntern As Integer
    Private AutentificacioSMTPIntern As Boolean
    Private FerServirSSLIntern As Boolean
    Private UsuariSMTPIntern As String
    Private ContrassenyaSMTPIntern As String

    ' --------------------------------------------------------------------------
    '  Definició de les propietats
    ' --------------------------------------------------------------------------
    ' Adreça electronica de l'usuari que envia el mail
    Public Property AdrecaDe() As String
        Get
            Return AdrecaFrom
        End Get
        Set(ByVal value As String)
            AdrecaFrom = value
        End Set
    End Property

    ' Nom de l'usuari que envia el mail
    Public Property NomDe() As String
        Get
            Return NomFrom
        End Get
        Set(ByVal value As String)
            NomFrom = value
        End Set
    End Property

    ' Adreça electronica per la resposta
    Public Property AdrecaResposta() As String
        Get
            Return AdrecaReplyTo
        End Get
        Set(ByVal value As String)
            AdrecaReplyTo = value
        End Set
    End Property

    ' Nom per la resposta
    Public Property NomResposta() As String
        Get
            Return NomReplyTo
        End Get
        Set(ByVal value As String)
            NomReplyTo = value
        End Set
    End Property

    ' Adreça electronica del destinatari al que envia el mail
    Public Property AdrecaDestiTo() As String
        Get
            Return Join(VectorAdrecesDestiTo, Delimitador)
        End Get
        Set(ByVal value As String)
            ' An empty string clears the list to Nothing, so Enviar adds no recipients of this
            ' kind.
            If value = "" Then
                VectorAdrecesDestiTo = Nothing
                Return
            End If
            VectorAdrecesDestiTo = Split(value, Delimitador)
        End Set
    End Property

    ' Noms dels destinataris al que envia el mail
    Public Property NomDestiTo() As String
        Get
            Return Join(VectorNomsDestiTo, Delimitador)
        End Get
        Set(ByVal value As String)
            If value = "" Then
                VectorNomsDestiTo = Nothing
                Return
            End If
            VectorNomsDestiTo = Split(value, Delimitador)
        End Set
    End Property

    ' Adreça electronica dels destinataris al que es desitja envia una copia
    Public Property AdrecaDestiCC() As String
        Get
            Return Join(VectorAdrecesDestiCC, Delimitador)
        End Get
        Set(ByVal value As String)
            If value = "" Then
                VectorAdrecesDestiCC = Nothing
                Return
            End If
            VectorAdrecesDestiCC = Split(value, Delimitador)
        End Set
    End Property

    ' Noms dels destinataris al que es desitja envia una copia
    Public Property NomDestiCC() As String
        Get
            Return Join(VectorNomsDestiCC, Delimitador)
        End Get
        Set(ByVal value As String)
            If value = "" Then
                VectorNomsDestiCC = Nothing
                Return
            End If
            VectorNomsDestiCC = Split(value, Delimitador)
        End Set
    End Property

    ' Adreça electronica dels destinataris al que es desitja envia una copia oculta (evita que apareixin)
    Public Property AdrecaDestiBcc() As String
        Get
            Return Join(VectorAdrecesDestiBCC, Delimitador)
        End Get
        Set(ByVal value As String)
            If value = "" Then
                VectorAdrecesDestiBCC = Nothing
                Return
            End If
            VectorAdrecesDestiBCC = Split(value, Delimitador)
        End Set
    End Property

    ' Assumpte del correu
    Public Property Assumpte() As String
        Get
            Return AssumpteIntern
        End Get
        Set(ByVal value As String)
            AssumpteIntern = value
        End Set
    End Property

    ' Indica si el texte a enviar esta en format HTML o es text pla
    Public Property EnHTML() As Boolean
        Get
            Return EnHTMLIntern
        End Get
        Set(ByVal value As Boolean)
            EnHTMLIntern = value
        End Set
    End Property

    ' Texte a enviar amb el correu
    Public Property Texte() As String
        Get
            Return TexteIntern
        End Get
        Set(ByVal value As String)
            TexteIntern = value
        End Set
    End Property

    ' Llista de fitxers sense ruta a annexar 
    Public Property Annexes() As String
        Get
            Return Join(VectorAnnexes, Delimitador)
        End Get
        Set(ByVal value As String)
            If value = "" Then
                VectorAnnexes = Nothing
                Return
            End If
            ' Paths are split on ";" exactly as given, with no trimming, so spaces around the
            ' separator stay in the path.
            VectorAnnexes = Split(value, Delimitador)
        End Set
    End Property

    ' Adreça (o nom) del servidor SMTP a utilitzar
    Public Property ServidorSMTP() As String
        Get
            Return ServidorSMTPIntern
        End Get
        Set(ByVal value As String)
            ServidorSMTPIntern = value
        End Set
    End Property

    ' Port a utilitzar en la connexió amb el servidor SMTP(Default = 25)
    Public Property PortSMTP() As Integer
        Get
            Return PortSMTPIntern
        End Get
        Set(ByVal value As Integer)
            PortSMTPIntern = value
        End Set
    End Property

    ' Cal utiltizar autentificació (identificació) amb el SMTP
    Public Property AutentificacioSMTP() As Boolean
        Get
            Return AutentificacioSMTPIntern
        End Get
        Set(ByVal value As Boolean)
            AutentificacioSMTPIntern = value
        End Set
    End Property

    ' Cal utiltizar connexió segura (ambl SSL) amb el servidor SMTP
    Public Property FerServirSSL() As Boolean
        Get
            Return FerServirSSLIntern
        End Get
        Set(ByVal value As Boolean)
            FerServirSSLIntern = value
        End Set
    End Property

    ' Usuari per autentificar en la connexio amb el servidor SMTP
    Public Property UsuariSMTP() As String
        Get
            Return UsuariSMTPIntern
        End Get
        Set(ByVal value As String)
            UsuariSMTPIntern = value
        End Set
    End Property

    ' Contrassenya per autentificar en la connexio amb el servidor SMTP
    Public Property ContrassenyaSMTP() As String
        Get
            Return ContrassenyaSMTPIntern
        End Get
        Set(ByVal value As String)
            ContrassenyaSMTPIntern = value
        End Set
    End Property

    ' --------------------------------------------------------------------------
    '  Procediment constructor
    ' --------------------------------------------------------------------------
    Public Sub New()
        NomFrom = ""
        AdrecaFrom = ""
        NomReplyTo = ""
        AdrecaReplyTo = ""
        VectorAdrecesDestiTo = Nothing
        VectorNomsDestiTo = Nothing
        VectorAdrecesDestiCC = Nothing
        VectorNomsDestiCC = Nothing
        VectorAdrecesDestiBCC = Nothing
        AssumpteIntern = ""
        ' The body is treated as HTML unless EnHTML is set to False.
        EnHTMLIntern = True
        TexteIntern = ""
        VectorAnnexes = Nothing
        VectorEnllacosHTML = Nothing
        ' Inicialitza els parametres de connexio amb el servidor SMTP
        ServidorSMTPIntern = ""
        ' Port 25 is used unless PortSMTP is changed.
        PortSMTPIntern = 25
        AutentificacioSMTPIntern = False
        FerServirSSLIntern = False
        UsuariSMTPIntern = ""
        ContrassenyaSMTPIntern = ""
    End Sub

    ''' <summary>
    ''' Loads an HTML file as the body and embeds the local images it references, rewriting their
    ''' src to cid: references.
    ''' </summary>
    Public Sub LlegeixTexteHTMLDeArxiu(ByVal NomHTML As String)
        Dim PosImg As Integer ' Posició de la pròxima imatge
        Dim Img As String     ' Url en disc de la Imatge
        Dim CIDImg As String  ' Identificador de la imatge (nom)
        ' The file is read as Windows-1252, the same encoding the HTML view uses when sending. Any
        ' earlier text and embedded images are replaced.
        TexteIntern = My.Computer.FileSystem.ReadAllText(NomHTML, System.Text.Encoding.GetEncoding(1252))
        EnHTMLIntern = True
        VectorEnllacosHTML = Nothing
        ' Identifica les imatges i les afegeix com a enllaços 
        Dim vegades As Integer = -1
        PosImg = 1
        Dim ImgHref As String
        ImgHref = ExtreureImatges(TexteIntern, PosImg)
        While ImgHref <> ""
            ' Si la imatge esta a la xarxa no es tracta
            If Left(ImgHref, 5) = "http:" Or Left(ImgHref, 6) = "https:" Then
            Else
                ' Afegeis la imatge com a enllaç 
                CIDImg = SolsNomArxiu(ImgHref)
                ' Els noms de les imatget venen com amb el ":"
                ' eliminats i amb el format de Unix, caldria
                ' revisar-ho buscant imatges amb "\" i dir-li
                ' que les no troben
                Img = Left(NomHTML, InStrRev(NomHTML, "\")) + ImgHref.Replace("/", "\")
                vegades += 1
                ' The array grows one slot per local image. On a failed load it shrinks back, and
                ' with vegades at -1 it becomes an empty array rather than Nothing, which Enviar
                ' loops over as 0 To -1 without adding anything.
                ReDim Preserve VectorEnllacosHTML(vegades)
                ' Errors are trapped around the constructor, so a missing image file shows a
                ' message box and drops that image instead of stopping the read.
                On Error Resume Next
                VectorEnllacosHTML(vegades) = New System.Net.Mail.LinkedResource(Img, ObtenirTipusArxiu(CIDImg))
                If Err.Number <> 0 Then
                    On Error GoTo 0
                    MsgBox("File not found  " + CIDImg, MsgBoxStyle.Critical)
                    vegades -= 1
                    ReDim Preserve VectorEnllacosHTML(vegades)
                Else
                    On Error GoTo 0
                    ' The ContentId and the "cid:" reference written into the text both use the
                    ' bare file name, so they must stay equal for the image to show embedded.
                    VectorEnllacosHTML(vegades).ContentId = CIDImg
                    ' Replace changes every occurrence of this href in the text, not just the
                    ' current tag.
                    TexteIntern = TexteIntern.Replace(ImgHref, "cid:" & CIDImg)
                End If
            End If
            ImgHref = ExtreureImatges(TexteIntern, PosImg)
        End While
    End Sub

    ' ---------------------------------------------------------------------
    '  Funció per enviar el missatge de correu
    '
    ' Utilitza els paràmetres de l'objecte per crear el missatge de 
    ' correu i l'envia al servidor SMTP degudament creidencialitzat.
    '
    ' Retorna "OK" si va tot correcte o un missatge d'error
    ' ---------------------------------------------------------------------
    Public Function Enviar() As String
        ' Variables locals del procediment
        Dim CorreuSortint As New System.Net.Mail.MailMessage
        Dim Resultat As String
        Dim Iterador As Integer
        Dim NomArxiu As String
        Dim MVAlternativa As System.Net.Mail.AlternateView = Nothing
        Dim MAnnexes As System.Net.Mail.Attachment
        Dim SMTP As System.Net.Mail.SmtpClient = Nothing
        Dim MCredencial As System.Net.NetworkCredential
        ' The defaults below hold for this send only; the fields keep what was set.
        Dim NomFromEnviament As String = NomFrom
        Dim AdrecaReplyToEnviament As String = AdrecaReplyTo
        Dim NomReplyToEnviament As String = NomReplyTo
        Try
            ' ----------------------------------------------------------------
            '   Preparar els camps d'adreça, desti i resposta
            ' ----------------------------------------------------------------
            If NomFromEnviament = "" Then
                NomFromEnviament = AdrecaFrom
            End If
            If AdrecaReplyToEnviament = "" Then
                AdrecaReplyToEnviament = AdrecaFrom
            End If
            If NomReplyToEnviament = "" Then
                NomReplyToEnviament = AdrecaReplyToEnviament
            End If
            CorreuSortint.From = New System.Net.Mail.MailAddress(AdrecaFrom, NomFromEnviament)
            CorreuSortint.ReplyTo = New System.Net.Mail.MailAddress(AdrecaReplyToEnviament, NomReplyToEnviament)
            ' Sender always carries the From address, even when a different reply address is set.
            CorreuSortint.Sender = New System.Net.Mail.MailAddress(AdrecaFrom)
            If VectorAdrecesDestiTo IsNot Nothing Then
                ' Names pair with addresses by position. This ReDim pads missing names with
                ' Nothing, which means no display name, or drops extra names. The resized array
                ' stays in the field after the call.
                ReDim Preserve VectorNomsDestiTo(UBound(VectorAdrecesDestiTo))
                For Iterador = 0 To UBound(VectorAdrecesDestiTo)
                    ' Addresses that fail the check are skipped without any error or message.
                    If AdrecaCorreuCorrecte(VectorAdrecesDestiTo(Iterador)) Then
                        CorreuSortint.To.Add(New System.Net.Mail.MailAddress(VectorAdrecesDestiTo(Iterador), VectorNomsDestiTo(Iterador)))
                    End If
                Next
            End If
            If VectorAdrecesDestiCC IsNot Nothing Then
                ReDim Preserve VectorNomsDestiCC(UBound(VectorAdrecesDestiCC))
                For Iterador = 0 To UBound(VectorAdrecesDestiCC)
                    If AdrecaCorreuCorrecte(VectorAdrecesDestiCC(Iterador)) Then
                        CorreuSortint.CC.Add(New System.Net.Mail.MailAddress(VectorAdrecesDestiCC(Iterador), VectorNomsDestiCC(Iterador)))
                    End If
                Next
            End If
            If VectorAdrecesDestiBCC IsNot Nothing Then
                ' Hidden recipients carry no display name.
                For Iterador = 0 To UBound(VectorAdrecesDestiBCC)
                    If AdrecaCorreuCorrecte(VectorAdrecesDestiBCC(Iterador)) Then
                        CorreuSortint.Bcc.Add(New System.Net.Mail.MailAddress(VectorAdrecesDestiBCC(Iterador)))
                    End If
                Next
            End If
            ' ----------------------------------------------------------------
            '   Preparar l'assumpte i el texte
            ' ----------------------------------------------------------------
            CorreuSortint.Subject = Assumpte
            If EnHTMLIntern Then
                ' Any linked images are attached to this HTML view, so they travel with the body.
                MVAlternativa = Net.Mail.AlternateView.CreateAlternateViewFromString(TexteIntern, System.Text.Encoding.GetEncoding(1252), Net.Mime.MediaTypeNames.Text.Html)
                If VectorEnllacosHTML IsNot Nothing Then
                    For Iterador = 0 To UBound(VectorEnllacosHTML)
                        MVAlternativa.LinkedResources.Add(VectorEnllacosHTML(Iterador))
                    Next
                End If
                CorreuSortint.AlternateViews.Add(MVAlternativa)
            Else
                CorreuSortint.IsBodyHtml = False
                CorreuSortint.BodyEncoding = System.Text.Encoding.GetEncoding(1252)
                CorreuSortint.Body = Texte
            End If
            ' ----------------------------------------------------------------
            '   Afegir les annexes
            ' ----------------------------------------------------------------
            If VectorAnnexes IsNot Nothing Then
                For Iterador = 0 To UBound(VectorAnnexes)
                    NomArxiu = SolsNomArxiu(VectorAnnexes(Iterador))
                    ' The media type comes from the file extension. Name is set to the bare file
                    ' name, so the recipient sees no local path.
                    MAnnexes = New System.Net.Mail.Attachment(VectorAnnexes(Iterador), ObtenirTipusArxiu(NomArxiu))
                    MAnnexes.Name = NomArxiu
                    CorreuSortint.Attachments.Add(MAnnexes)
                Next
            End If
            ' ----------------------------------------------------------------
            '   Preparar el SMTP
            ' ----------------------------------------------------------------
            SMTP = New Net.Mail.SmtpClient(ServidorSMTPIntern, PortSMTPIntern)
            ' Only the credentials set below are sent; the current Windows user's credentials are
            ' never used.
            SMTP.UseDefaultCredentials = False
            If AutentificacioSMTPIntern Then
                ' Crea objet de credencial
                MCredencial = New System.Net.NetworkCredential(UsuariSMTPIntern, _
                                                    ContrassenyaSMTPIntern)
                SMTP.Credentials = MCredencial
            End If
            If FerServirSSLIntern Then
                SMTP.EnableSsl = True
            End If
            ' ----------------------------------------------------------------
            '   Envia el missatge
            ' ----------------------------------------------------------------
            SMTP.Send(CorreuSortint)
            Resultat = "OK"
        Catch ex As Exception
            ' A malformed address, the server's refusal or an attachment that can't be opened,
            ' for example.
            Resultat = "ER: " + ex.Message
        End Try
        ' The linked images belong to this object and serve the next send too, so disposing the
        ' message must not close them.
        If MVAlternativa IsNot Nothing Then MVAlternativa.LinkedResources.Clear()
        If SMTP IsNot Nothing Then SMTP.Dispose()
        CorreuSortint.Dispose()
        Return Resultat
    End Function

    ' ---------------------------------------------------------------------
    '  Funció per comprovar que una adreça de correu és correcta
    '
    '  Comprova que conté una @ i un . en qualsevol lloc.
    ' ---------------------------------------------------------------------
    Public Function AdrecaCorreuCorrecte(ByVal Adreca As String) As Boolean
        ' An empty string returns False. The check is loose: "a.b@c" passes.
        If InStr(Adreca, "@") = 0 Then Return False
        If InStr(Adreca, ".") = 0 Then Return False
        Return True
    End Function

    ' ====================================================================
    '  Funcions privades per al funcionament de la classe
    ' ====================================================================
    ' ---------------------------------------------------------------------
    '  Identificar el proper enllaç d'imatge a un html
    ' ---------------------------------------------------------------------
    Private Function ExtreureImatges(ByVal Texte As String, ByRef Posicio As Integer) As String
        Dim PosImg As Integer
        Dim PosFi As Integer

        ' Only the exact lower-cased form <img src=" is found. The +10 skips those nine characters
        ' plus the opening double quote, and the URL ends at the next double quote. For <img
        ' src="img/a.gif"> at index 40, the URL starts at 50 and "img/a.gif" is returned.
        PosImg = Texte.ToLower.IndexOf("<img src=", Posicio)
        If PosImg >= 0 Then
            PosFi = Texte.IndexOf(Chr(34), PosImg + 10)
        Else
            Return ""
        End If
        PosImg = PosImg + 10
        ' Posicio is left at the start of the URL, so the next search begins inside this tag and
        ' moves on to the following <img src=.
        Posicio = PosImg
        Return Texte.Substring(PosImg, PosFi - PosImg)
    End Function


    ' ---------------------------------------------------------------------
    '  Extraure l'ultim component del nom de l'arxiu de la ruta
    ' ---------------------------------------------------------------------
    Private Function SolsNomArxiu(ByVal NomArxiu As String) As String
        Dim NomTractat As String
        Dim VectorNom() As String
        NomTractat = Replace(NomArxiu, "/", "\")
        ' A name with no separator is returned whole.
        VectorNom = Split(NomTractat, "\")
        Return VectorNom(UBound(VectorNom))
    End Function

    ' ---------------------------------------------------------------------
    '  Extraure l'ultim component del nom de l'arxiu de la ruta del
    '  registre per saber el tipus
    ' ---------------------------------------------------------------------
    Private Function ObtenirTipusArxiu(ByVal NomArxiu As String, Optional ByVal ValorDefecte As String = "application/octet-stream") As String
        Dim ClauRegistre As Microsoft.Win32.RegistryKey = Nothing
        Dim PosPunt As Integer
        Dim TipusDadesRegistre As Microsoft.Win32.RegistryValueKind
        Dim ClauContentType As String = ""
        Dim Extensio As String
        Dim Valor As String = "Content Type"
        ' The extension includes the dot and is looked up as a key under HKEY_CLASSES_ROOT, for
        ' example "foto.jpg" gives ".jpg". A name with no dot gets the default type.
        PosPunt = InStrRev(NomArxiu, ".")
        If PosPunt > 0 Then
            Extensio = Mid(NomArxiu, PosPunt)
        Else
            Return ValorDefecte
        End If
        Try
            ' A missing key gives Nothing, so the next call throws and the catch below returns the
            ' default type.
            ClauRegistre = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(Extensio)
            ' Comprovar que existeix
            TipusDadesRegistre = ClauRegistre.GetValueKind(Valor)
            If TipusDadesRegistre = Microsoft.Win32.RegistryValueKind.String Then
                ClauContentType = ClauRegistre.GetValue(Valor).ToString
            End If
            ClauRegistre.Close()
        Catch ex As Exception
            If ClauRegistre IsNot Nothing Then ClauRegistre.Close()
            Return ValorDefecte
        End Try
        Return ClauContentType
    End Function


End Class
