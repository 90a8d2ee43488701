Public Class LicencaTests

    Public Sub New()
        CultureInfo.CurrentCulture = New CultureInfo("pt-BR")
    End Sub

    Private Shared Function Decodifica(ByVal Codigo As String) As CRLicencaUso
        Dim Licenca As New CRLicencaUso
        Licenca.CR_Decodifica(Codigo)
        Return Licenca
    End Function

    <Fact>
    Public Sub DecodesAFullCode()
        Dim Licenca As CRLicencaUso = Decodifica("XXXXXXXXDAC4AE2170")
        Assert.Equal(1S, Licenca.CR_Modo)
        Assert.Equal(180S, Licenca.CR_NroUsuarios)
        Assert.Equal(2600S, Licenca.CR_NroColaboradores)
        Assert.Equal("122026", Licenca.CR_MesAnoVigencia)
    End Sub

    <Theory>
    <InlineData("D", 1)>
    <InlineData("A", 2)>
    <InlineData("B", 3)>
    <InlineData("d", 8)>
    Public Sub TheNinthCharacterSelectsTheMode(ByVal Letra As String, ByVal Modo As Short)
        Assert.Equal(Modo, Decodifica("XXXXXXXX" & Letra & "AC4AE2170").CR_Modo)
    End Sub

    <Fact>
    Public Sub LowerCaseHexDigitsReadAsUpperCase()
        Dim Licenca As CRLicencaUso = Decodifica("XXXXXXXXDac4ae2170")
        Assert.Equal(180S, Licenca.CR_NroUsuarios)
        Assert.Equal(2600S, Licenca.CR_NroColaboradores)
        Assert.Equal("122026", Licenca.CR_MesAnoVigencia)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("   ")>
    Public Sub ABlankCodeLeavesEveryPropertyAsItWas(ByVal Codigo As String)
        Dim Licenca As CRLicencaUso = Decodifica("XXXXXXXXBAC4AE2170")
        Licenca.CR_Decodifica(Codigo)
        Assert.Equal(3S, Licenca.CR_Modo)
        Assert.Equal(180S, Licenca.CR_NroUsuarios)
        Assert.Equal(2600S, Licenca.CR_NroColaboradores)
        Assert.Equal("122026", Licenca.CR_MesAnoVigencia)
    End Sub

    <Fact>
    Public Sub ACodeTooShortClampsTheCountsAndLeavesNoValidity()
        Dim Licenca As CRLicencaUso = Decodifica("XXXXXXXXDAC4AE2170")
        Licenca.CR_Decodifica("XXXXXXXXD")
        Assert.Equal(0S, Licenca.CR_NroUsuarios)
        Assert.Equal(0S, Licenca.CR_NroColaboradores)
        Assert.Equal("", Licenca.CR_MesAnoVigencia)
    End Sub

End Class
