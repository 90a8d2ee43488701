''' <summary>
''' Checks that CRLicencaUso.CR_Decodifica fills the mode, the user and collaborator counts and the
''' month-year validity from a code, under pt-BR culture. Decodifica runs one code through a fresh
''' instance, and AssertLicenca compares all four properties at once. The blank and too-short cases
''' decode onto an instance that already holds a full code, showing what a second call keeps or
''' resets.
''' </summary>
Public Class LicencaTests

    Public Sub New()
        CultureInfo.CurrentCulture = New CultureInfo("pt-BR")
    End Sub

    Private Shared Function Decodifica(ByVal Codigo As String) As CRLicencaUso
        Dim Licenca As New CRLicencaUso
        Licenca.CR_Decodifica(Codigo)
        Return Licenca
    End Function

    Private Shared Sub AssertLicenca(ByVal Licenca As CRLicencaUso, ByVal Modo As Short, ByVal Usuarios As Short, _
                                     ByVal Colaboradores As Short, ByVal Vigencia As String)
        Assert.Equal(Modo, Licenca.CR_Modo)
        Assert.Equal(Usuarios, Licenca.CR_NroUsuarios)
        Assert.Equal(Colaboradores, Licenca.CR_NroColaboradores)
        Assert.Equal(Vigencia, Licenca.CR_MesAnoVigencia)
    End Sub

    <Fact>
    Public Sub DecodesAFullCode()
        AssertLicenca(Decodifica("XXXXXXXXDAC4AE2170"), 1, 180, 2600, "122026")
    End Sub

    <Theory>
    <InlineData("D", 1)>
    <InlineData("A", 2)>
    <InlineData("B", 3)>
    <InlineData("d", 8)>
    Public Sub TheNinthCharacterSelectsTheMode(ByVal Letra As String, ByVal Modo As Short)
        ' Only the ninth character changes; the rest is the code of DecodesAFullCode.
        Assert.Equal(Modo, Decodifica("XXXXXXXX" & Letra & "AC4AE2170").CR_Modo)
    End Sub

    <Fact>
    Public Sub LowerCaseHexDigitsReadAsUpperCase()
        AssertLicenca(Decodifica("XXXXXXXXDac4ae2170"), 1, 180, 2600, "122026")
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("   ")>
    Public Sub ABlankCodeLeavesEveryPropertyAsItWas(ByVal Codigo As String)
        Dim Licenca As CRLicencaUso = Decodifica("XXXXXXXXBAC4AE2170")
        Licenca.CR_Decodifica(Codigo)
        ' A blank or all-space code changes nothing, so mode 3 from the B code remains.
        AssertLicenca(Licenca, 3, 180, 2600, "122026")
    End Sub

    <Fact>
    Public Sub ACodeTooShortClampsTheCountsAndLeavesNoValidity()
        Dim Licenca As CRLicencaUso = Decodifica("XXXXXXXXDAC4AE2170")
        Licenca.CR_Decodifica("XXXXXXXXD")
        AssertLicenca(Licenca, 1, 0, 0, "")
    End Sub

End Class
