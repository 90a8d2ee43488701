''' <summary>
''' Each test joins o77Concorrencia to a new SQLite file as the example does, with NroEstacoes 2.
''' </summary>
Public Class ConcorrenciaTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own empty temporary file, so no test sees another's rows.
    ''' </summary>
    Private ReadOnly mArquivo As String = Path.GetTempFileName()
    Private ReadOnly mConcorrencia As New o77Concorrencia

    Public Sub New()
        CultureInfo.CurrentCulture = New CultureInfo("pt-BR")
        mConcorrencia.BDConectStr = "Data Source=" & mArquivo
        mConcorrencia.BDConexao.Open(mConcorrencia.BDConectStr)
        mConcorrencia.BDConexao.Execute(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "SIS_CTRL_ACESSO.sql")))
        mConcorrencia.NroEstacoes = 2
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pooled SQLite connections can keep the file open, so the pools are cleared before it is
        ' deleted.
        SqliteConnection.ClearAllPools()
        File.Delete(mArquivo)
    End Sub

    ''' <summary>
    ''' Reads through a connection of its own, apart from the library's, binds each value in order
    ''' as $0, $1 and so on, and returns every row as an array.
    ''' </summary>
    Private Function Consulta(ByVal SQLStr As String, ByVal ParamArray Valores() As Object) As List(Of Object())
        Dim Linhas As New List(Of Object())
        Using Con As New SqliteConnection("Data Source=" & mArquivo)
            Con.Open()
            Dim Cmd As SqliteCommand = Con.CreateCommand()
            Cmd.CommandText = SQLStr
            For intAux As Integer = 0 To Valores.Length - 1
                Cmd.Parameters.AddWithValue("$" & intAux, Valores(intAux))
            Next
            Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                Do While Reader.Read()
                    Dim Linha(Reader.FieldCount - 1) As Object
                    Reader.GetValues(Linha)
                    Linhas.Add(Linha)
                Loop
            End Using
        End Using
        Return Linhas
    End Function

    ''' <summary>Plants a row stamped at Quando in SetTimeStamp's layout.</summary>
    Private Sub Planta(ByVal NroEstacao As Short, ByVal Quando As Date, ByVal StatusConexao As Short)
        ' The stamp is day, month, year, hour, minute and second in hex, two digits each but four
        ' for the year; 14:07:09, for example, ends in 0E0709.
        Consulta("INSERT INTO SIS_CTRL_ACESSO VALUES($0, $1, $2)", NroEstacao, String.Format("{0:X2}{1:X2}{2:X4}{3:X2}{4:X2}{5:X2}", _
            Quando.Day, Quando.Month, Quando.Year, Quando.Hour, Quando.Minute, Quando.Second), StatusConexao)
    End Sub

    Private Function Estacoes() As String
        Return String.Join(",", Consulta("SELECT NroEstacao FROM SIS_CTRL_ACESSO ORDER BY NroEstacao").Select(Function(Linha) Linha(0)))
    End Function

    Private Function Linha(ByVal NroEstacao As Short) As Object()
        Return Consulta("SELECT Controle, StatusConexao FROM SIS_CTRL_ACESSO WHERE NroEstacao = $0", NroEstacao)(0)
    End Function

    ''' <summary>Asserts that the stamp is 14 hex characters that read back as the present moment.</summary>
    Private Shared Sub AssertStampIsNow(ByVal Controle As String)
        Assert.Matches("^[0-9A-F]{14}$", Controle)
        Dim Hex As Func(Of Integer, Integer, Integer) = Function(Inicio, Tamanho) Convert.ToInt32(Controle.Substring(Inicio, Tamanho), 16)
        ' Reads the fields back from the same offsets: day at 0, month at 2, year at 4, then hour,
        ' minute and second at 8, 10 and 12.
        Dim Quando As New Date(Hex(4, 4), Hex(2, 2), Hex(0, 2), Hex(8, 2), Hex(10, 2), Hex(12, 2))
        ' The stamp drops fractions of a second and the run takes time, hence the window from one
        ' second ahead to five behind.
        Assert.InRange((Now - Quando).TotalSeconds, -1, 5)
    End Sub

    ''' <summary>
    ''' Returns the Err number raised by the action, or 0 when it raises nothing.
    ''' </summary>
    Private Shared Function ErroDe(ByVal Acao As Action) As Integer
        Try
            Acao()
        Catch ex As Exception
            Return Err.Number
        End Try
        Return 0
    End Function

    <Fact>
    Public Sub LogInEstacaoStampsTheStationsRowWithThePresentMoment()
        mConcorrencia.LogInEstacao(1)
        Assert.Equal("1", Estacoes())
        AssertStampIsNow(Linha(1)(0))
        ' SQLite hands StatusConexao back as a Long, hence 0L.
        Assert.Equal(0L, Linha(1)(1))
    End Sub

    <Fact>
    Public Sub LogOutEstacaoRemovesOnlyThatStationsRow()
        mConcorrencia.LogInEstacao(1)
        mConcorrencia.LogInEstacao(2)
        mConcorrencia.LogOutEstacao(1)
        Assert.Equal("2", Estacoes())
    End Sub

    <Fact>
    Public Sub SetTimeStampRenewsTheStampAndKeepsStatusConexao()
        Planta(1, Now.AddHours(-1), 1)
        mConcorrencia.SetTimeStamp(1)
        AssertStampIsNow(Linha(1)(0))
        ' Planted with status 1, the row keeps it after its stamp is renewed.
        Assert.Equal(1L, Linha(1)(1))
    End Sub

    <Fact>
    Public Sub ALoginAtTheLimitIsRefusedWith304EvenForAStationAlreadyIn()
        Dim Antes As Date = Now.AddHours(-1)
        Planta(1, Antes, 0)
        Planta(2, Antes, 0)
        ' Both slots of NroEstacoes 2 are taken, so a new station and station 1, which already has
        ' a row, are refused alike.
        Assert.Equal(304, ErroDe(Sub() mConcorrencia.LogInEstacao(3)))
        Assert.Equal(304, ErroDe(Sub() mConcorrencia.LogInEstacao(1)))
        Assert.Equal("1,2", Estacoes())
        ' Equal stamps show that the refused login left station 1's row unrenewed.
        Assert.Equal(Linha(2)(0), Linha(1)(0))
    End Sub

    <Fact>
    Public Sub StaleAndMarkedRowsArePurgedBeforeCounting()
        Planta(1, Now.AddHours(-10).AddMinutes(-1), 0)
        Planta(2, Now, 1)
        Planta(3, Now.AddHours(-9), 0)
        ' Row 1 is 10 h 1 min old and row 2 has status 1, so both go; row 3, 9 h old, stays,
        ' leaving room for station 4.
        mConcorrencia.LogInEstacao(4)
        Assert.Equal("3,4", Estacoes())
    End Sub

End Class
