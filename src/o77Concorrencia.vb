' Limits how many workstations may be logged in at once, using the SIS_CTRL_ACESSO table through
' an ADODB connection that this class never opens itself. LogInEstacao first calls sGarbage, which
' decodes each row's Controle timestamp through fDelta and deletes rows older than 36000 seconds.
' It then compares the remaining row count with NroEstacoes and raises error 304 when the limit is
' reached. Otherwise it writes the station's timestamp. The timestamp is a hex string built by
' fConvHex and read back by fConvDec at fixed positions, so the two must stay in step.
Option Strict Off
Option Explicit On 

Imports ADODB
Imports VBLibrary

Public Class o77Concorrencia
	
    ' Declarações para a Implementação
    Private mCon As Connection = New Connection
    Private mConectStr As String = ""
    Private mNroEstacoes As Short

    Public Property BDConectStr() As String
        Get
            BDConectStr = mConectStr
        End Get
        Set(ByVal Value As String)
            mConectStr = Value
        End Set
    End Property
    Public Property BDConexao() As Connection
        Get
            BDConexao = mCon
        End Get
        Set(ByVal Value As Connection)
            mCon = Value
        End Set
    End Property
    Public Property NroEstacoes() As Short
        Get
            NroEstacoes = mNroEstacoes
        End Get
        Set(ByVal Value As Short)
            mNroEstacoes = Value
        End Set
    End Property

    ''' <summary>
    ''' The count includes this station's own row if one exists. So a station that logs in again
    ''' while the table is full is also refused, and a limit of 0 refuses everyone.
    ''' </summary>
    Public Sub LogInEstacao(ByVal pNroEstacao As Short)

        'Executa o Garbage Collector...
        sGarbage()

        'Verifica o Número de Estações já Conectados...
        If fContaLogados() >= mNroEstacoes Then
            Err.Raise(304, "LoginEstação", , "HUMANUS")
        End If

        'Grava TimeStamp para a Estação Corrente...
        SetTimeStamp(pNroEstacao)

    End Sub

    Public Sub LogOutEstacao(ByVal pNroEstacao As Short)

        ' Removing the row frees one slot for the count done at login.
        mCon.Execute("DELETE FROM SIS_CTRL_ACESSO WHERE NroEstacao=" & pNroEstacao)

    End Sub

    ''' <summary>
    ''' Each of the six parts becomes an even-length hex string. Day, month, hour, minute and second
    ''' take two characters each, for example 59 gives "3B". A year from 4096 down to 256 gives
    ''' three digits padded to four. That makes 14 characters, matching the slices in fDelta.
    ''' </summary>
    Public Sub SetTimeStamp(ByVal pNroEstacao As Short)

        Dim btNum(6) As Short
        Dim btIdx As Short
        Dim TimeStamp As String = ""

        btNum(0) = Day(Now)
        btNum(1) = Month(Now)
        btNum(2) = Year(Now)
        btNum(3) = Hour(Now)
        btNum(4) = Minute(Now)
        btNum(5) = Second(Now)

        For btIdx = 0 To 5
            TimeStamp = TimeStamp & fConvHex(btNum(btIdx))
        Next btIdx

        sGravaTimeStamp(pNroEstacao, TimeStamp)

    End Sub

    ''' <summary>
    ''' Counts every row, so stale rows must be purged first, as LogInEstacao does.
    ''' </summary>
    Private Function fContaLogados() As Short

        Dim Rst As Recordset
        Dim SQLStr As String

        SQLStr = "SELECT count(*) as C FROM SIS_CTRL_ACESSO"
        Rst = mCon.Execute(SQLStr, , 0)

        If Not Rst.EOF Then
            Return Rst.Fields("c").Value
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Values below 16 get a "0" prefix, and a negative value comes out as "0*". Larger values are
    ''' built from the right by repeated division by 16. For example, 300 gives "C", then "2", then
    ''' the leading "1", making "12C", which is padded to "012C".
    ''' </summary>
    Private Function fConvHex(ByVal Dec As Short) As String

        Dim intQuociente As Object = Nothing
        Dim intResto As Short
        Dim strRetorno As String = ""

        If Dec < 16 Then
            strRetorno = "0" & fDecHex(Dec)
            Return strRetorno
        End If

        strRetorno = ""
        intQuociente = Dec

        Do While intQuociente > 15
            intResto = CInt(intQuociente) Mod 16
            strRetorno = fDecHex(intResto) & strRetorno
            intQuociente = Fix(intQuociente / 16)
        Loop

        strRetorno = fDecHex(intQuociente) & strRetorno

        ' Option Strict Off lets the nonzero remainder of an odd length act as True.
        If VB6Methods.Len6(strRetorno) Mod 2 Then
            strRetorno = "0" & strRetorno
        End If

        fConvHex = strRetorno

    End Function

    ''' <summary>
    ''' Reverses the string and weights digit k by vbBnum16(k). For example, "012C" reverses to
    ''' "C210": 12+2*16+1*256+0*4096=300. A fifth digit meets weight 0 and a sixth is out of bounds,
    ''' so only four digits count. Values above 32767 overflow Short.
    ''' </summary>
    Private Function fConvDec(ByVal Hex As String) As Short

        Dim intKount As Object = Nothing
        Dim intConv As Short
        Dim strTemp As String = ""
        Dim vbDgt16 As Object = Nothing
        Dim intIDX As Object
        Dim intAux As Short
        Dim vbBnum16(5) As Short

        intIDX = VB6Methods.Len6(Hex)
        vbBnum16(0) = 0
        vbBnum16(1) = 1
        vbBnum16(2) = 16
        vbBnum16(3) = 256
        vbBnum16(4) = 4096

        For intKount = 1 To intIDX
            strTemp = Mid(Hex, intKount, 1) & strTemp
        Next intKount

        For intKount = 1 To intIDX
            vbDgt16 = Mid(strTemp, intKount, 1)
            intAux = fHexDec(vbDgt16)
            intConv = intConv + intAux * vbBnum16(intKount)
        Next intKount

        fConvDec = intConv

    End Function

    ''' <summary>
    ''' Any value outside 0–15 becomes "*".
    ''' </summary>
    Private Function fDecHex(ByVal Digito As Short) As String

        Dim strRetorno As String = ""

        Select Case Digito

            Case 0, 1, 2, 3, 4, 5, 6, 7, 8, 9

                strRetorno = CStr(Digito)

            Case 10

                strRetorno = "A"

            Case 11

                strRetorno = "B"

            Case 12

                strRetorno = "C"

            Case 13

                strRetorno = "D"

            Case 14

                strRetorno = "E"

            Case 15

                strRetorno = "F"

            Case Else

                strRetorno = "*"

        End Select

        fDecHex = strRetorno

    End Function

    Private Function fHexDec(ByVal Hex As String) As Short

        Dim lngRetorno As Short

        Select Case UCase(Hex)

            Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"

                lngRetorno = CShort(Hex)

            Case "A"

                lngRetorno = 10

            Case "B"

                lngRetorno = 11

            Case "C"

                lngRetorno = 12

            Case "D"

                lngRetorno = 13

            Case "E"

                lngRetorno = 14

            Case "F"

                lngRetorno = 15

            Case Else

                lngRetorno = -1

        End Select

        fHexDec = lngRetorno

    End Function

    ''' <summary>
    ''' Inserts a row on first login and updates only Controle afterwards. The INSERT has no column
    ''' list, so it relies on the table having exactly these three columns in this order, with 0
    ''' going to the third.
    ''' </summary>
    Private Sub sGravaTimeStamp(ByVal NroEstacao As Short, ByVal TimeStamp As String)

        Dim Rst As Recordset
        Dim SQLStr As String

        SQLStr = "SELECT * FROM SIS_CTRL_ACESSO"
        SQLStr = SQLStr & " WHERE NroEstacao=" & NroEstacao

        Rst = mCon.Execute(SQLStr, , 0)

        If Rst.EOF Then
            'Não existia o registro...
            SQLStr = "INSERT INTO SIS_CTRL_ACESSO VALUES("
            SQLStr = SQLStr & NroEstacao & ",'" & TimeStamp & "',0)"
        Else
            'Registro já existia...
            SQLStr = "UPDATE SIS_CTRL_ACESSO SET Controle='" & TimeStamp
            SQLStr = SQLStr & "' WHERE NroEstacao=" & NroEstacao
        End If

        mCon.Execute(SQLStr)

    End Sub

    ''' <summary>
    ''' Flags stale rows while walking the recordset, then deletes all flagged rows in one
    ''' statement. That statement also removes rows already carrying StatusConexao=1.
    ''' </summary>
    Private Sub sGarbage()

        Dim Rst As Recordset
        Dim SQLStr As String
        Dim NroEstacao As Short
        Dim TimeStamp As String = ""

        SQLStr = "SELECT * FROM SIS_CTRL_ACESSO"
        SQLStr = SQLStr & " ORDER BY NroEstacao ASC"

        Rst = mCon.Execute(SQLStr, , 0)

        Do While Not Rst.EOF
            'Verifica a Hora de Logon das estações...

            NroEstacao = Rst.Fields("NroEstacao").Value
            TimeStamp = Rst.Fields("Controle").Value

            ' The value is in seconds, so 36000 is ten hours. An empty Controle gives 0, so such a
            ' row is never purged.
            If fDelta(TimeStamp) > 36000 Then
                'Acima de 10 Horas...Deleta...
                mCon.Execute("UPDATE SIS_CTRL_ACESSO SET StatusConexao=1 WHERE NroEstacao=" & NroEstacao)
            End If

            Rst.MoveNext()
            VB6Methods.DoEvents6()

        Loop

        'Aqui faz a Garbage de Fato...
        mCon.Execute("DELETE FROM SIS_CTRL_ACESSO WHERE StatusConexao=1")

        Rst = Nothing

    End Sub

    ''' <summary>
    ''' Slices the 14-character stamp at fixed positions: day, month, four-character year, hour,
    ''' minute, second. It decodes each part with fConvDec, rebuilds the text in day/month/year
    ''' order, and returns the seconds from that moment to Now. A stamp in the past gives a positive
    ''' value.
    ''' </summary>
    Private Function fDelta(ByVal TimeStamp As String) As Integer

        Dim Dia As Object = Nothing
        Dim Mes As Object = Nothing
        Dim Ano As Object = Nothing
        Dim Horas As Object = Nothing
        Dim Minutos As Object = Nothing
        Dim Segs As Short
        Dim strDia As Object = Nothing
        Dim strMes As Object = Nothing
        Dim strAno As Object = Nothing
        Dim strHoras As Object = Nothing
        Dim strMinutos As Object = Nothing
        Dim strSegs As String = ""
        Dim strNow As Object = Nothing

        Dim DataTimeStamp As Date

        If TimeStamp = "" Then
            fDelta = 0
            Exit Function
        End If

        strDia = Mid(TimeStamp, 1, 2)
        strMes = Mid(TimeStamp, 3, 2)
        strAno = Mid(TimeStamp, 5, 4)
        strHoras = Mid(TimeStamp, 9, 2)
        strMinutos = Mid(TimeStamp, 11, 2)
        strSegs = Mid(TimeStamp, 13, 2)
        Dia = Me.fConvDec(strDia)
        Mes = Me.fConvDec(strMes)
        Ano = Me.fConvDec(strAno)
        Horas = Me.fConvDec(strHoras)
        Minutos = Me.fConvDec(strMinutos)
        Segs = Me.fConvDec(strSegs)

        DataTimeStamp = CDate(VB6Methods.Format6(Dia & "/" & Mes & "/" & Ano & " " & _
            Horas & ":" & Minutos & ":" & Segs, "dd/mm/yyyy hh:mm:ss", FirstDayOfWeek.System, FirstWeekOfYear.System))

        strNow = VB6Methods.Format6(Now, "dd/mm/yyyy hh:mm:ss", FirstDayOfWeek.System, FirstWeekOfYear.System)

        fDelta = VB6VariantMethods.DateDiff6("s", DataTimeStamp, CDate(strNow), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)

    End Function

End Class
