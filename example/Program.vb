' Runs the library's jobs as a calling program does:
'   licenca CODE | entra DB N MAX | sai DB N | renova DB N
Module Program

    Function Main(ByVal args() As String) As Integer
        ' Fixes the culture to pt-BR so that dates and numbers formatted during the run do not
        ' depend on the machine's settings.
        CultureInfo.CurrentCulture = New CultureInfo("pt-BR")

        ' args(0) names the job; the licence job needs no database, so it returns before any
        ' connection is opened.
        If args(0) = "licenca" Then
            Dim Licenca As New CRLicencaUso
            Licenca.CR_Decodifica(args(1))
            Console.WriteLine("CR_Modo=" & Licenca.CR_Modo)
            Console.WriteLine("CR_NroUsuarios=" & Licenca.CR_NroUsuarios)
            Console.WriteLine("CR_NroColaboradores=" & Licenca.CR_NroColaboradores)
            Console.WriteLine("CR_MesAnoVigencia=" & Licenca.CR_MesAnoVigencia)
            Return 0
        End If

        Dim Concorrencia As New o77Concorrencia
        Concorrencia.BDConectStr = "Data Source=" & args(1)
        Concorrencia.BDConexao.Open(Concorrencia.BDConectStr)
        ' Every database job first runs the SIS_CTRL_ACESSO.sql script found beside the program,
        ' on the SQLite file given as DB.
        Concorrencia.BDConexao.Execute(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "SIS_CTRL_ACESSO.sql")))

        Select Case args(0)
            Case "entra"
                ' The limit must be set before LogInEstacao, which checks the stations against it.
                Concorrencia.NroEstacoes = CShort(args(3))
                Try
                    Concorrencia.LogInEstacao(CShort(args(2)))
                Catch ex As Exception
                    ' A refused login shows only through Err, so its number is printed and the
                    ' exit code is 1.
                    Console.WriteLine("erro " & Err.Number)
                    Return 1
                End Try
            Case "sai"
                Concorrencia.LogOutEstacao(CShort(args(2)))
            Case "renova"
                Concorrencia.SetTimeStamp(CShort(args(2)))
        End Select

        Dim Rst As ADODB.Recordset = Concorrencia.BDConexao.Execute("SELECT NroEstacao, Controle FROM SIS_CTRL_ACESSO ORDER BY NroEstacao")
        Do While Not Rst.EOF
            Console.WriteLine(Rst.Fields("NroEstacao").Value & " " & Rst.Fields("Controle").Value)
            Rst.MoveNext()
        Loop
        Return 0
    End Function

End Module
