Option Strict On
Option Explicit On

<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
Partial Friend Class Strings

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
    Friend Sub New()
        MyBase.New()
    End Sub

    '<summary>
    '  Returns the cached ResourceManager instance used by this class.
    '</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("PortableFlowsheetBase.Strings", GetType(Strings).GetTypeInfo.Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    '<summary>
    '  Overrides the current thread's CurrentUICulture property for all
    '  resource lookups using this strongly typed resource class.
    '</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(value As Global.System.Globalization.CultureInfo)
            resourceCulture = value
        End Set
    End Property

    Friend Shared ReadOnly Property Abrindoarquivo() As String
        Get
            Return ResourceManager.GetString("Abrindoarquivo", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Abrindosimulao() As String
        Get
            Return ResourceManager.GetString("Abrindosimulao", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AbrirSalvar() As String
        Get
            Return ResourceManager.GetString("AbrirSalvar", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AbsorptionColumn() As String
        Get
            Return ResourceManager.GetString("AbsorptionColumn", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AbsorptionColumn_Desc() As String
        Get
            Return ResourceManager.GetString("AbsorptionColumn_Desc", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Aceleracao() As String
        Get
            Return ResourceManager.GetString("Aceleracao", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ActivityCoefficients() As String
        Get
            Return ResourceManager.GetString("ActivityCoefficients", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Add() As String
        Get
            Return ResourceManager.GetString("Add", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AddUnitSystemFromSimulation() As String
        Get
            Return ResourceManager.GetString("AddUnitSystemFromSimulation", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Adicionarfigura() As String
        Get
            Return ResourceManager.GetString("Adicionarfigura", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AdicionarHipottico() As String
        Get
            Return ResourceManager.GetString("AdicionarHipottico", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AdicionarNovaReacaoCinetica() As String
        Get
            Return ResourceManager.GetString("AdicionarNovaReacaoCinetica", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AdicionarNovaReacaodeConversao() As String
        Get
            Return ResourceManager.GetString("AdicionarNovaReacaodeConversao", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AdicionarNovaReacaodeEquilibrio() As String
        Get
            Return ResourceManager.GetString("AdicionarNovaReacaodeEquilibrio", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Adicionesubstnciassi() As String
        Get
            Return ResourceManager.GetString("Adicionesubstnciassi", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Adicionoobjetosaoflu() As String
        Get
            Return ResourceManager.GetString("Adicionoobjetosaoflu", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AdjustValue() As String
        Get
            Return ResourceManager.GetString("AdjustValue", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AF() As String
        Get
            Return ResourceManager.GetString("AF", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Ajustando() As String
        Get
            Return ResourceManager.GetString("Ajustando", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Ajuste() As String
        Get
            Return ResourceManager.GetString("Ajuste", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Ajuste_Desc() As String
        Get
            Return ResourceManager.GetString("Ajuste_Desc", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Ajustecanceladopelou() As String
        Get
            Return ResourceManager.GetString("Ajustecanceladopelou", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Altereasconfiguraesd() As String
        Get
            Return ResourceManager.GetString("Altereasconfiguraesd", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Altura() As String
        Get
            Return ResourceManager.GetString("Altura", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Alturadafiguraempixe() As String
        Get
            Return ResourceManager.GetString("Alturadafiguraempixe", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Alturadeimpresso() As String
        Get
            Return ResourceManager.GetString("Alturadeimpresso", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Alturadoobjetoempixe() As String
        Get
            Return ResourceManager.GetString("Alturadoobjetoempixe", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Anotaes() As String
        Get
            Return ResourceManager.GetString("Anotaes", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AoCarbono() As String
        Get
            Return ResourceManager.GetString("AoCarbono", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AoComum() As String
        Get
            Return ResourceManager.GetString("AoComum", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AoInoxidvel() As String
        Get
            Return ResourceManager.GetString("AoInoxidvel", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Aparncia2() As String
        Get
            Return ResourceManager.GetString("Aparncia2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Aquecedor() As String
        Get
            Return ResourceManager.GetString("Aquecedor", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Aquecedor_Desc() As String
        Get
            Return ResourceManager.GetString("Aquecedor_Desc", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Aquecedores() As String
        Get
            Return ResourceManager.GetString("Aquecedores", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AquecimentoResfriame() As String
        Get
            Return ResourceManager.GetString("AquecimentoResfriame", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AquecResfr() As String
        Get
            Return ResourceManager.GetString("AquecResfr", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Aqueous() As String
        Get
            Return ResourceManager.GetString("Aqueous", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Ar() As String
        Get
            Return ResourceManager.GetString("Ar", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Ar1() As String
        Get
            Return ResourceManager.GetString("Ar1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Area() As String
        Get
            Return ResourceManager.GetString("Area", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AreYouSure() As String
        Get
            Return ResourceManager.GetString("AreYouSure", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Arquivo() As String
        Get
            Return ResourceManager.GetString("Arquivo", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Asfalto() As String
        Get
            Return ResourceManager.GetString("Asfalto", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Aspropriedadessocalc() As String
        Get
            Return ResourceManager.GetString("Aspropriedadessocalc", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AssistentedeConfigur() As String
        Get
            Return ResourceManager.GetString("AssistentedeConfigur", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Asvazesvolumtricasde() As String
        Get
            Return ResourceManager.GetString("Asvazesvolumtricasde", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Atabelapodeseroculta() As String
        Get
            Return ResourceManager.GetString("Atabelapodeseroculta", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Ateno() As String
        Get
            Return ResourceManager.GetString("Ateno", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Ateno2() As String
        Get
            Return ResourceManager.GetString("Ateno2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Ativo() As String
        Get
            Return ResourceManager.GetString("Ativo", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Atrasonaacelerao() As String
        Get
            Return ResourceManager.GetString("Atrasonaacelerao", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Autodimensionar() As String
        Get
            Return ResourceManager.GetString("Autodimensionar", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AutoSize() As String
        Get
            Return ResourceManager.GetString("AutoSize", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Avarivelmanipuladaat() As String
        Get
            Return ResourceManager.GetString("Avarivelmanipuladaat", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Avarivelmanipuladano() As String
        Get
            Return ResourceManager.GetString("Avarivelmanipuladano", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Aviso() As String
        Get
            Return ResourceManager.GetString("Aviso", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Avisos() As String
        Get
            Return ResourceManager.GetString("Avisos", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Avisos1() As String
        Get
            Return ResourceManager.GetString("Avisos1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AzureClientCheckingForServerOnEndpoint() As String
        Get
            Return ResourceManager.GetString("AzureClientCheckingForServerOnEndpoint", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AzureClientConnectingtoSB() As String
        Get
            Return ResourceManager.GetString("AzureClientConnectingtoSB", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AzureClientNoServerOnEndpoint() As String
        Get
            Return ResourceManager.GetString("AzureClientNoServerOnEndpoint", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property AzureClientServerFoundOnEndpoint() As String
        Get
            Return ResourceManager.GetString("AzureClientServerFoundOnEndpoint", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BancodeDados() As String
        Get
            Return ResourceManager.GetString("BancodeDados", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Base() As String
        Get
            Return ResourceManager.GetString("Base", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Basedacomposio() As String
        Get
            Return ResourceManager.GetString("Basedacomposio", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Beta() As String
        Get
            Return ResourceManager.GetString("Beta", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BETA1() As String
        Get
            Return ResourceManager.GetString("BETA1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BinEnvError_DuplicateCompound() As String
        Get
            Return ResourceManager.GetString("BinEnvError_DuplicateCompound", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BinEnvError_TwoCompoundsMinimum() As String
        Get
            Return ResourceManager.GetString("BinEnvError_TwoCompoundsMinimum", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BlackOil_BSW() As String
        Get
            Return ResourceManager.GetString("BlackOil_BSW", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BlackOil_GOR() As String
        Get
            Return ResourceManager.GetString("BlackOil_GOR", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BlackOil_PNA_A() As String
        Get
            Return ResourceManager.GetString("BlackOil_PNA_A", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BlackOil_PNA_N() As String
        Get
            Return ResourceManager.GetString("BlackOil_PNA_N", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BlackOil_PNA_P() As String
        Get
            Return ResourceManager.GetString("BlackOil_PNA_P", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BlackOil_SGG() As String
        Get
            Return ResourceManager.GetString("BlackOil_SGG", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BlackOil_SGO() As String
        Get
            Return ResourceManager.GetString("BlackOil_SGO", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BlackOil_T1() As String
        Get
            Return ResourceManager.GetString("BlackOil_T1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BlackOil_T2() As String
        Get
            Return ResourceManager.GetString("BlackOil_T2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BlackOil_V1() As String
        Get
            Return ResourceManager.GetString("BlackOil_V1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BlackOil_V2() As String
        Get
            Return ResourceManager.GetString("BlackOil_V2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Bomba() As String
        Get
            Return ResourceManager.GetString("Bomba", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Bomba_Desc() As String
        Get
            Return ResourceManager.GetString("Bomba_Desc", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Bombas() As String
        Get
            Return ResourceManager.GetString("Bombas", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BorderColor() As String
        Get
            Return ResourceManager.GetString("BorderColor", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BothPhasesNotAllowed() As String
        Get
            Return ResourceManager.GetString("BothPhasesNotAllowed", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Bottomo3() As String
        Get
            Return ResourceManager.GetString("Bottomo3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BubblePress() As String
        Get
            Return ResourceManager.GetString("BubblePress", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BubbleTemp() As String
        Get
            Return ResourceManager.GetString("BubbleTemp", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BuildDate() As String
        Get
            Return ResourceManager.GetString("BuildDate", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property BuildNumber() As String
        Get
            Return ResourceManager.GetString("BuildNumber", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Cabealho() As String
        Get
            Return ResourceManager.GetString("Cabealho", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property caixa_de_texto() As String
        Get
            Return ResourceManager.GetString("caixa_de_texto", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CaixadeTexto() As String
        Get
            Return ResourceManager.GetString("CaixadeTexto", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Calculado() As String
        Get
            Return ResourceManager.GetString("Calculado", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Calculadocomsucesso() As String
        Get
            Return ResourceManager.GetString("Calculadocomsucesso", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Calculadorativado() As String
        Get
            Return ResourceManager.GetString("Calculadorativado", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Calculadordesativado() As String
        Get
            Return ResourceManager.GetString("Calculadordesativado", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CalculadorDesativado1() As String
        Get
            Return ResourceManager.GetString("CalculadorDesativado1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CalculadorOcioso() As String
        Get
            Return ResourceManager.GetString("CalculadorOcioso", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Calculando() As String
        Get
            Return ResourceManager.GetString("Calculando", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CalculandoFatordeAjuste() As String
        Get
            Return ResourceManager.GetString("CalculandoFatordeAjuste", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Calcularobjetodestin() As String
        Get
            Return ResourceManager.GetString("Calcularobjetodestin", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CalculateTargetObjec() As String
        Get
            Return ResourceManager.GetString("CalculateTargetObjec", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CalculatingWith() As String
        Get
            Return ResourceManager.GetString("CalculatingWith", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CalculationAborted() As String
        Get
            Return ResourceManager.GetString("CalculationAborted", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Calor() As String
        Get
            Return ResourceManager.GetString("Calor", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Calor1() As String
        Get
            Return ResourceManager.GetString("Calor1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CalorFornecido() As String
        Get
            Return ResourceManager.GetString("CalorFornecido", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CalorRemovido() As String
        Get
            Return ResourceManager.GetString("CalorRemovido", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Calorremovidodacorre() As String
        Get
            Return ResourceManager.GetString("Calorremovidodacorre", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Calortransferido() As String
        Get
            Return ResourceManager.GetString("Calortransferido", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Calortrocado() As String
        Get
            Return ResourceManager.GetString("Calortrocado", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Cancelado() As String
        Get
            Return ResourceManager.GetString("Cancelado", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CancelText() As String
        Get
            Return ResourceManager.GetString("CancelText", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CapacidadeCalorfica() As String
        Get
            Return ResourceManager.GetString("CapacidadeCalorfica", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Capacidadecalorficad() As String
        Get
            Return ResourceManager.GetString("Capacidadecalorficad", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CapacidadeCalorficaP() As String
        Get
            Return ResourceManager.GetString("CapacidadeCalorficaP", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CapacidadeCalorficaP2() As String
        Get
            Return ResourceManager.GetString("CapacidadeCalorficaP2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CapeOpenUnitOperation() As String
        Get
            Return ResourceManager.GetString("CapeOpenUnitOperation", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CapeOpenUnitOperation1() As String
        Get
            Return ResourceManager.GetString("CapeOpenUnitOperation1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property carregadocomsucesso() As String
        Get
            Return ResourceManager.GetString("carregadocomsucesso", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CarregandoNotcias() As String
        Get
            Return ResourceManager.GetString("CarregandoNotcias", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Cascalho() As String
        Get
            Return ResourceManager.GetString("Cascalho", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CASNumber() As String
        Get
            Return ResourceManager.GetString("CASNumber", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CellIsReading() As String
        Get
            Return ResourceManager.GetString("CellIsReading", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CellIsWriting() As String
        Get
            Return ResourceManager.GetString("CellIsWriting", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CellWillWrite() As String
        Get
            Return ResourceManager.GetString("CellWillWrite", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Changes() As String
        Get
            Return ResourceManager.GetString("Changes", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ChaoSeaderAcentricFactor() As String
        Get
            Return ResourceManager.GetString("ChaoSeaderAcentricFactor", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ChaoSeaderLiquidMolarVolume() As String
        Get
            Return ResourceManager.GetString("ChaoSeaderLiquidMolarVolume", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ChaoSeaderSolubilityParameter() As String
        Get
            Return ResourceManager.GetString("ChaoSeaderSolubilityParameter", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Charge() As String
        Get
            Return ResourceManager.GetString("Charge", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ClientConnected() As String
        Get
            Return ResourceManager.GetString("ClientConnected", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ClientConnectingError() As String
        Get
            Return ResourceManager.GetString("ClientConnectingError", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ClientDataProcessingError() As String
        Get
            Return ResourceManager.GetString("ClientDataProcessingError", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ClientMessageFromServer() As String
        Get
            Return ResourceManager.GetString("ClientMessageFromServer", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ClientSavingTempFile() As String
        Get
            Return ResourceManager.GetString("ClientSavingTempFile", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ClientSendDataError() As String
        Get
            Return ResourceManager.GetString("ClientSendDataError", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ClientSendingData() As String
        Get
            Return ResourceManager.GetString("ClientSendingData", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ClientSentDataOK() As String
        Get
            Return ResourceManager.GetString("ClientSentDataOK", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ClientUpdatedDataOK() As String
        Get
            Return ResourceManager.GetString("ClientUpdatedDataOK", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ClientUpdatingData() As String
        Get
            Return ResourceManager.GetString("ClientUpdatingData", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ClientWaitingForResults() As String
        Get
            Return ResourceManager.GetString("ClientWaitingForResults", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CliqueemOKparalimparamalha() As String
        Get
            Return ResourceManager.GetString("CliqueemOKparalimparamalha", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CliqueemRecalcularpa() As String
        Get
            Return ResourceManager.GetString("CliqueemRecalcularpa", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Cliquenobotocomretic() As String
        Get
            Return ResourceManager.GetString("Cliquenobotocomretic", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Cliquenobotocomretic2() As String
        Get
            Return ResourceManager.GetString("Cliquenobotocomretic2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Cliquenobotocomretic3() As String
        Get
            Return ResourceManager.GetString("Cliquenobotocomretic3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Cliquenobotocomretic4() As String
        Get
            Return ResourceManager.GetString("Cliquenobotocomretic4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Cliquenobotocomretic5() As String
        Get
            Return ResourceManager.GetString("Cliquenobotocomretic5", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Cliquenobotocomretic6() As String
        Get
            Return ResourceManager.GetString("Cliquenobotocomretic6", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Cliqueparaeditar() As String
        Get
            Return ResourceManager.GetString("Cliqueparaeditar", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CliqueparaexibiroPai() As String
        Get
            Return ResourceManager.GetString("CliqueparaexibiroPai", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CliqueparaexibiroPai1() As String
        Get
            Return ResourceManager.GetString("CliqueparaexibiroPai1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Cliqueparaselecionar() As String
        Get
            Return ResourceManager.GetString("Cliqueparaselecionar", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Cliqueparaselecionar1() As String
        Get
            Return ResourceManager.GetString("Cliqueparaselecionar1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CoefdeTransfdeCalor() As String
        Get
            Return ResourceManager.GetString("CoefdeTransfdeCalor", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property col() As String
        Get
            Return ResourceManager.GetString("col", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Coluna1Fonte() As String
        Get
            Return ResourceManager.GetString("Coluna1Fonte", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Coluna2Fonte() As String
        Get
            Return ResourceManager.GetString("Coluna2Fonte", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Coluna3Fonte() As String
        Get
            Return ResourceManager.GetString("Coluna3Fonte", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property comentarios_sobre_a_() As String
        Get
            Return ResourceManager.GetString("comentarios_sobre_a_", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CompAlrPresent() As String
        Get
            Return ResourceManager.GetString("CompAlrPresent", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CompHypo() As String
        Get
            Return ResourceManager.GetString("CompHypo", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CompMissingData() As String
        Get
            Return ResourceManager.GetString("CompMissingData", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CompNormal() As String
        Get
            Return ResourceManager.GetString("CompNormal", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ComponentDistribution() As String
        Get
            Return ResourceManager.GetString("ComponentDistribution", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Componente() As String
        Get
            Return ResourceManager.GetString("Componente", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Componentes() As String
        Get
            Return ResourceManager.GetString("Componentes", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ComponentesConversoes() As String
        Get
            Return ResourceManager.GetString("ComponentesConversoes", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ComponentSeparator() As String
        Get
            Return ResourceManager.GetString("ComponentSeparator", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ComponentSeparator_Desc() As String
        Get
            Return ResourceManager.GetString("ComponentSeparator_Desc", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Composiesmolares2() As String
        Get
            Return ResourceManager.GetString("Composiesmolares2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Composiesmssicas2() As String
        Get
            Return ResourceManager.GetString("Composiesmssicas2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Composiesvolumtrica2() As String
        Get
            Return ResourceManager.GetString("Composiesvolumtrica2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ComposiodaMistura() As String
        Get
            Return ResourceManager.GetString("ComposiodaMistura", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ComposiodaPhaseLquida() As String
        Get
            Return ResourceManager.GetString("ComposiodaPhaseLquida", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ComposiodaPhaseVapor() As String
        Get
            Return ResourceManager.GetString("ComposiodaPhaseVapor", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ComposioemFraesMolar() As String
        Get
            Return ResourceManager.GetString("ComposioemFraesMolar", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Composiomolardamistu() As String
        Get
            Return ResourceManager.GetString("Composiomolardamistu", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Composiomssicadamist() As String
        Get
            Return ResourceManager.GetString("Composiomssicadamist", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CompositionBasis() As String
        Get
            Return ResourceManager.GetString("CompositionBasis", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Compound() As String
        Get
            Return ResourceManager.GetString("Compound", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CompoundNotFound() As String
        Get
            Return ResourceManager.GetString("CompoundNotFound", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CompPseudo() As String
        Get
            Return ResourceManager.GetString("CompPseudo", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CompressibilidadeCrt() As String
        Get
            Return ResourceManager.GetString("CompressibilidadeCrt", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Compressor() As String
        Get
            Return ResourceManager.GetString("Compressor", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CompressorAdiabtico() As String
        Get
            Return ResourceManager.GetString("CompressorAdiabtico", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CompressorAdiabtico_Desc() As String
        Get
            Return ResourceManager.GetString("CompressorAdiabtico_Desc", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Compressores() As String
        Get
            Return ResourceManager.GetString("Compressores", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Compressores1() As String
        Get
            Return ResourceManager.GetString("Compressores1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Comprimento() As String
        Get
            Return ResourceManager.GetString("Comprimento", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Comprimentodoobjetoe() As String
        Get
            Return ResourceManager.GetString("Comprimentodoobjetoe", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ComprimentoHead() As String
        Get
            Return ResourceManager.GetString("ComprimentoHead", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Comprimentom() As String
        Get
            Return ResourceManager.GetString("Comprimentom", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Computador() As String
        Get
            Return ResourceManager.GetString("Computador", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CompViewerError1() As String
        Get
            Return ResourceManager.GetString("CompViewerError1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ConcentraoMolar() As String
        Get
            Return ResourceManager.GetString("ConcentraoMolar", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ConcentraoMssica() As String
        Get
            Return ResourceManager.GetString("ConcentraoMssica", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ConcMolar() As String
        Get
            Return ResourceManager.GetString("ConcMolar", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ConcMssica() As String
        Get
            Return ResourceManager.GetString("ConcMssica", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Concreto() As String
        Get
            Return ResourceManager.GetString("Concreto", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Condies() As String
        Get
            Return ResourceManager.GetString("Condies", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Condies1() As String
        Get
            Return ResourceManager.GetString("Condies1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Condutividadetrmica() As String
        Get
            Return ResourceManager.GetString("Condutividadetrmica", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Condutividadetrmicad() As String
        Get
            Return ResourceManager.GetString("Condutividadetrmicad", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Condutividadetrmicad1() As String
        Get
            Return ResourceManager.GetString("Condutividadetrmicad1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Condutividadetrmicad2() As String
        Get
            Return ResourceManager.GetString("Condutividadetrmicad2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CondutividadeTrmicad3() As String
        Get
            Return ResourceManager.GetString("CondutividadeTrmicad3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CondutividadeTrmicad4() As String
        Get
            Return ResourceManager.GetString("CondutividadeTrmicad4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CondutividadetrmicaF() As String
        Get
            Return ResourceManager.GetString("CondutividadetrmicaF", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CondutividadetrmicaF1() As String
        Get
            Return ResourceManager.GetString("CondutividadetrmicaF1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CondutividadetrmicaF2() As String
        Get
            Return ResourceManager.GetString("CondutividadetrmicaF2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CondutividadetrmicaF3() As String
        Get
            Return ResourceManager.GetString("CondutividadetrmicaF3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CondutividadetrmicaF4() As String
        Get
            Return ResourceManager.GetString("CondutividadetrmicaF4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CondutividadetrmicaM() As String
        Get
            Return ResourceManager.GetString("CondutividadetrmicaM", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property CondutividadetrmicFa() As String
        Get
            Return ResourceManager.GetString("CondutividadetrmicFa", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Conectadoaentrada() As String
        Get
            Return ResourceManager.GetString("Conectadoaentrada", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Conectadoasada() As String
        Get
            Return ResourceManager.GetString("Conectadoasada", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ConectarDesconectarO() As String
        Get
            Return ResourceManager.GetString("ConectarDesconectarO", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Conexes1() As String
        Get
            Return ResourceManager.GetString("Conexes1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Configuraes1() As String
        Get
            Return ResourceManager.GetString("Configuraes1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Configuraes2() As String
        Get
            Return ResourceManager.GetString("Configuraes2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ConfigurarPacotedePropriedades() As String
        Get
            Return ResourceManager.GetString("ConfigurarPacotedePropriedades", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property Configuroolayoutdasj() As String
        Get
            Return ResourceManager.GetString("Configuroolayoutdasj", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property ConfirmAddUnitSystemFromSimulation() As String
        Get
            Return ResourceManager.GetString("ConfirmAddUnitSystemFromSimulation", resourceCulture)
        End Get
    End Property
End Class
