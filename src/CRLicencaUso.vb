' Holds the fields of a usage licence and fills most of them by decoding an encoded licence
' string. CR_Decodifica copies the string's first eighteen characters one by one, turns chosen
' ones into hex digit values through fHexDec, then weights and scales them into the mode, user
' count, collaborator count and month-year of validity. Callers read the results through the
' properties after decoding. A blank input leaves every field as it was.
Imports System.Runtime.InteropServices
Imports VBLibrary

''' <summary>
''' The ProgId gives COM clients a name for creating this class.
''' </summary>
<ProgId("CRLicMgr77.CRLicencaUso"), _
    VB6ObjectAttribute("CRLicMgr77.CRLicencaUso")> _
Public Class CRLicencaUso
    Private mCNPJ As String = ""
    Private mRazaoSocial As String = ""
    Private mNroUsuarios As Int16
    Private mNroColaboradores As Int16
    Private mMAVigencia As String = ""
    Private mModo As Int16
    Private mLicenca As String = ""

    Public Property CR_CNPJ() As String
        Get
            Return mCNPJ
        End Get
        Set(ByVal value As String)
            mCNPJ = value
        End Set
    End Property

    Public Property CR_RazaoSocial() As String
        Get
            Return mRazaoSocial
        End Get
        Set(ByVal value As String)
            mRazaoSocial = value
        End Set
    End Property

    Public Property CR_NroUsuarios() As Int16
        Get
            Return mNroUsuarios
        End Get
        Set(ByVal value As Int16)
            mNroUsuarios = value
        End Set
    End Property

    Public Property CR_NroColaboradores() As Int16
        Get
            Return mNroColaboradores
        End Get
        Set(ByVal value As Int16)
            mNroColaboradores = value
        End Set
    End Property

    Public Property CR_MesAnoVigencia() As String
        Get
            Return mMAVigencia
        End Get
        Set(ByVal value As String)
            mMAVigencia = value
        End Set
    End Property

    Public Property CR_Modo() As Int16
        Get
            Return mModo
        End Get
        Set(ByVal value As Int16)
            mModo = value
        End Set
    End Property

    Public Property CR_Licenca() As String
        Get
            Return mLicenca
        End Get
        Set(ByVal value As String)
            mLicenca = value
        End Set
    End Property

    ''' <summary>
    ''' Characters sit in Licenca(1..18), and slot 0 is unused. On a short input, Mid returns ""
    ''' past the end, and those slots decode to -1.
    ''' </summary>
    Public Sub CR_Decodifica(ByVal pLUCodificada As String)
        Dim Licenca(18) As String
        Dim intAux As Int16
        Dim intAux1 As Int16
        Dim intAux2 As Int16
        Dim intAux3 As Int16

        If Trim(pLUCodificada) <> "" Then

            For intAux = 1 To 18
                Licenca(intAux) = Mid(pLUCodificada, intAux, 1)
            Next intAux

            'Identificar o MODO...

            If Licenca(9) = "D" Then
                mModo = 1
            ElseIf Licenca(9) = "A" Then
                mModo = 2
            ElseIf Licenca(9) = "B" Then
                mModo = 3
            Else
                ' Any other character at position 9, including an empty one, falls to mode 8.
                mModo = 8
            End If

            'Obter a quantidade de Usuários...

            intAux1 = fHexDec(Licenca(12))
            intAux2 = fHexDec(Licenca(15)) * 16
            intAux3 = fHexDec(Licenca(18)) * 256
            ' Positions 12, 15 and 18 form a three-digit hex number with 12 as the lowest digit.
            ' For example, "3", "2", "1" gives 3+32+256=291, which becomes 1455 users. The largest
            ' value, FFF, gives 20475, which still fits Int16.
            mNroUsuarios = (intAux1 + intAux2 + intAux3) * 5
            If mNroUsuarios < 0 Then mNroUsuarios = 0

            'Obter a quantidade de Colaboradores...

            intAux1 = fHexDec(Licenca(13))
            intAux3 = fHexDec(Licenca(16)) * 16
            ' Position 13 is the low digit and position 16 the high one. For example, "A" and "1"
            ' give (10+16)*100=2600. FF gives 25500.
            mNroColaboradores = (intAux1 + intAux3) * 100
            If mNroColaboradores < 0 Then mNroColaboradores = 0

            'Obter o MesAno da Vigencia...

            intAux1 = fHexDec(Licenca(10))
            intAux2 = fHexDec(Licenca(14)) * 16
            intAux3 = fHexDec(Licenca(17)) * 256

            intAux = fHexDec(Licenca(11))
            ' The result stays blank if the digit at position 11 is invalid or the weighted sum
            ' from positions 10, 14 and 17 is negative.
            If (intAux < 0) Or (intAux1 + intAux2 + intAux3 < 0) Then
                mMAVigencia = ""
            Else
                ' "0#" pads the position-11 value to two digits. For example, "3" with "1","0","1"
                ' at 10, 14 and 17 gives "03" & CStr(1+0+256) = "03257".
                mMAVigencia = VB6Methods.Format6(intAux, "0#", FirstDayOfWeek.System, FirstWeekOfYear.System) & _
                    CStr(intAux1 + intAux2 + intAux3)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps one character, case-insensitively, to 0–15. An empty, multi-character or non-hex input
    ''' returns -1, which callers add into their sums.
    ''' </summary>
    Private Function fHexDec(ByVal Hex As String) As Int16

        Dim lngRetorno As Int16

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
    ''' Reverses the string so index 1 is the least significant digit, fills vbBnum16(k) with
    ''' 16^(k-1), and sums digit times weight. For example, "1F" reverses to "F1", giving
    ''' 15*1+1*16=31. Blank input returns 0. Nine or more characters overflow Integer while the
    ''' table is built.
    ''' </summary>
    Private Function fConvDec(ByVal Hex As String) As Integer

        Dim intKount As Object = Nothing
        Dim ValorConv As Integer
        Dim strTemp As String = ""
        Dim vbDgt16 As Object = Nothing
        Dim vbBnum16() As Integer

        Dim intIDX As Short
        Dim Aux As Integer

        If Trim(Hex) = "" Then
            fConvDec = 0
            Exit Function
        End If

        ReDim vbBnum16(VB6Methods.Len6(Hex))

        '0   1    2    3    4    5    6      7     8      9       10


        '0 , 1  , 16 , 256 ,4096, 65536, 1048576, 16777216, 268435456,
        '4294967296

        intIDX = VB6Methods.Len6(Hex)
        vbBnum16(0) = 0


        vbBnum16(1) = 1

        Aux = 1

        For intKount = 2 To intIDX

            vbBnum16(intKount) = Aux * 16

            Aux = Aux * 16

        Next

        For intKount = 1 To intIDX
            strTemp = Mid$(Hex, intKount, 1) & strTemp
        Next

        For intKount = 1 To intIDX

            vbDgt16 = Mid$(strTemp, intKount, 1)

            Aux = fHexDec(vbDgt16)

            ValorConv = ValorConv + Aux * vbBnum16(intKount)

        Next

        fConvDec = ValorConv

    End Function

End Class
