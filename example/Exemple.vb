' Does a back end's part: calls both libraries directly, as COM would, with the accounts and
' servers of the README's local setup.
Module Exemple

    Sub Main(ByVal args() As String)
        Dim Ordre As String = If(args.Length > 0, args(0), "")
        ' Each order wants an exact argument count, the order word included; any other count falls
        ' to the usage line.
        If Ordre = "sms" And args.Length = 3 Then
            Dim Client As New ClientSMS.SMS
            Dim Id As String = Client.Envia("backend", "secret", args(1), args(2), "BackEnd", "", "")
            Console.WriteLine("Envia: " & Id)
            ' Estat is asked with the id Envia returned and the number it went to.
            Console.WriteLine("Estat: " & Client.Estat("backend", "secret", Id, args(1)))
        ElseIf Ordre = "correu" And (args.Length = 4 Or args.Length = 5) Then
            Dim Correu As New ClientCorreu.EnviarCorreu
            ' The attachment is optional: with four arguments an empty path is passed.
            Console.WriteLine(Correu.EnviaUnCorreu("backend@localhost.localdomain", "Back end", args(1), "", "", "", "", False,
                                                   args(2), args(3), If(args.Length = 5, args(4), ""), False, "localhost", 25, "", "", False))
        ElseIf Ordre = "bustia" And args.Length = 1 Then
            Dim Correu As New ClientCorreu.EnviarCorreu
            ' The mailbox calls keep this order: open, count, download and delete message 1,
            ' numbered from 1, then close.
            Console.WriteLine("Obrir: " & Correu.RecepcioObrirConnexio("localhost", 110, "prova@localhost.localdomain", "prova123", False))
            Console.WriteLine("Missatges: " & Correu.RecepcioQuantsMissatgesHiHa())
            Console.WriteLine("Missatge 1:" & vbCrLf & Correu.RecepcioBaixarUnMissatge(1))
            Console.WriteLine("Eliminar 1: " & Correu.RecepcioEliminarUnMissatge(1))
            Correu.RecepcioTancarConnexio()
        Else
            Console.Error.WriteLine("usage: Exemple.exe sms TEL TEXT | correu TO SUBJECT BODY [ATTACHMENT] | bustia")
            ' Exit code 2 marks wrong usage.
            Environment.Exit(2)
        End If
    End Sub

End Module
