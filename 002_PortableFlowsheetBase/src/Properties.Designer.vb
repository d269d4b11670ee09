<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend Class Properties

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    Friend Sub New()
        MyBase.New()
    End Sub

    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("PortableFlowsheetBase.Properties", GetType(Properties).GetTypeInfo().Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(value As Global.System.Globalization.CultureInfo)
            resourceCulture = value
        End Set
    End Property

    Friend Shared ReadOnly Property PROP_AC_0() As String
        Get
            Return ResourceManager.GetString("PROP_AC_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_AC_1() As String
        Get
            Return ResourceManager.GetString("PROP_AC_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_AC_2() As String
        Get
            Return ResourceManager.GetString("PROP_AC_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CL_0() As String
        Get
            Return ResourceManager.GetString("PROP_CL_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CL_1() As String
        Get
            Return ResourceManager.GetString("PROP_CL_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CL_2() As String
        Get
            Return ResourceManager.GetString("PROP_CL_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CL_3() As String
        Get
            Return ResourceManager.GetString("PROP_CL_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CL_4() As String
        Get
            Return ResourceManager.GetString("PROP_CL_4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CL_5() As String
        Get
            Return ResourceManager.GetString("PROP_CL_5", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CO_0() As String
        Get
            Return ResourceManager.GetString("PROP_CO_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CO_1() As String
        Get
            Return ResourceManager.GetString("PROP_CO_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CO_2() As String
        Get
            Return ResourceManager.GetString("PROP_CO_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CO_3() As String
        Get
            Return ResourceManager.GetString("PROP_CO_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CO_4() As String
        Get
            Return ResourceManager.GetString("PROP_CO_4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CP_0() As String
        Get
            Return ResourceManager.GetString("PROP_CP_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CR_0() As String
        Get
            Return ResourceManager.GetString("PROP_CR_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CS_0() As String
        Get
            Return ResourceManager.GetString("PROP_CS_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CS_01() As String
        Get
            Return ResourceManager.GetString("PROP_CS_01", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CS_1() As String
        Get
            Return ResourceManager.GetString("PROP_CS_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CS_2() As String
        Get
            Return ResourceManager.GetString("PROP_CS_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CS_3() As String
        Get
            Return ResourceManager.GetString("PROP_CS_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_CS_4() As String
        Get
            Return ResourceManager.GetString("PROP_CS_4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_DC_0() As String
        Get
            Return ResourceManager.GetString("PROP_DC_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_DC_1() As String
        Get
            Return ResourceManager.GetString("PROP_DC_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_DC_2() As String
        Get
            Return ResourceManager.GetString("PROP_DC_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_DC_3() As String
        Get
            Return ResourceManager.GetString("PROP_DC_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_DC_4() As String
        Get
            Return ResourceManager.GetString("PROP_DC_4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_DC_5() As String
        Get
            Return ResourceManager.GetString("PROP_DC_5", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_DC_6() As String
        Get
            Return ResourceManager.GetString("PROP_DC_6", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_DC_7() As String
        Get
            Return ResourceManager.GetString("PROP_DC_7", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_EQ_0() As String
        Get
            Return ResourceManager.GetString("PROP_EQ_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_ER_0() As String
        Get
            Return ResourceManager.GetString("PROP_ER_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_ER_1() As String
        Get
            Return ResourceManager.GetString("PROP_ER_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_ER_2() As String
        Get
            Return ResourceManager.GetString("PROP_ER_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_ES_0() As String
        Get
            Return ResourceManager.GetString("PROP_ES_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_FT_0() As String
        Get
            Return ResourceManager.GetString("PROP_FT_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_FT_1() As String
        Get
            Return ResourceManager.GetString("PROP_FT_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_FT_2() As String
        Get
            Return ResourceManager.GetString("PROP_FT_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_FT_3() As String
        Get
            Return ResourceManager.GetString("PROP_FT_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_FT_4() As String
        Get
            Return ResourceManager.GetString("PROP_FT_4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_FT_5() As String
        Get
            Return ResourceManager.GetString("PROP_FT_5", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_FT_6() As String
        Get
            Return ResourceManager.GetString("PROP_FT_6", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_FT_7() As String
        Get
            Return ResourceManager.GetString("PROP_FT_7", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_GR_0() As String
        Get
            Return ResourceManager.GetString("PROP_GR_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_GR_1() As String
        Get
            Return ResourceManager.GetString("PROP_GR_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HT_0() As String
        Get
            Return ResourceManager.GetString("PROP_HT_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HT_1() As String
        Get
            Return ResourceManager.GetString("PROP_HT_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HT_2() As String
        Get
            Return ResourceManager.GetString("PROP_HT_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HT_3() As String
        Get
            Return ResourceManager.GetString("PROP_HT_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HT_4() As String
        Get
            Return ResourceManager.GetString("PROP_HT_4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HT_5() As String
        Get
            Return ResourceManager.GetString("PROP_HT_5", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_0() As String
        Get
            Return ResourceManager.GetString("PROP_HX_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_1() As String
        Get
            Return ResourceManager.GetString("PROP_HX_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_10() As String
        Get
            Return ResourceManager.GetString("PROP_HX_10", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_11() As String
        Get
            Return ResourceManager.GetString("PROP_HX_11", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_12() As String
        Get
            Return ResourceManager.GetString("PROP_HX_12", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_13() As String
        Get
            Return ResourceManager.GetString("PROP_HX_13", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_14() As String
        Get
            Return ResourceManager.GetString("PROP_HX_14", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_15() As String
        Get
            Return ResourceManager.GetString("PROP_HX_15", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_16() As String
        Get
            Return ResourceManager.GetString("PROP_HX_16", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_17() As String
        Get
            Return ResourceManager.GetString("PROP_HX_17", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_18() As String
        Get
            Return ResourceManager.GetString("PROP_HX_18", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_19() As String
        Get
            Return ResourceManager.GetString("PROP_HX_19", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_2() As String
        Get
            Return ResourceManager.GetString("PROP_HX_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_20() As String
        Get
            Return ResourceManager.GetString("PROP_HX_20", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_21() As String
        Get
            Return ResourceManager.GetString("PROP_HX_21", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_22() As String
        Get
            Return ResourceManager.GetString("PROP_HX_22", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_23() As String
        Get
            Return ResourceManager.GetString("PROP_HX_23", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_24() As String
        Get
            Return ResourceManager.GetString("PROP_HX_24", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_25() As String
        Get
            Return ResourceManager.GetString("PROP_HX_25", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_26() As String
        Get
            Return ResourceManager.GetString("PROP_HX_26", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_27() As String
        Get
            Return ResourceManager.GetString("PROP_HX_27", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_3() As String
        Get
            Return ResourceManager.GetString("PROP_HX_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_4() As String
        Get
            Return ResourceManager.GetString("PROP_HX_4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_5() As String
        Get
            Return ResourceManager.GetString("PROP_HX_5", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_6() As String
        Get
            Return ResourceManager.GetString("PROP_HX_6", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_7() As String
        Get
            Return ResourceManager.GetString("PROP_HX_7", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_8() As String
        Get
            Return ResourceManager.GetString("PROP_HX_8", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_HX_9() As String
        Get
            Return ResourceManager.GetString("PROP_HX_9", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_0() As String
        Get
            Return ResourceManager.GetString("PROP_MS_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_1() As String
        Get
            Return ResourceManager.GetString("PROP_MS_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_10() As String
        Get
            Return ResourceManager.GetString("PROP_MS_10", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_100() As String
        Get
            Return ResourceManager.GetString("PROP_MS_100", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_101() As String
        Get
            Return ResourceManager.GetString("PROP_MS_101", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_102() As String
        Get
            Return ResourceManager.GetString("PROP_MS_102", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_103() As String
        Get
            Return ResourceManager.GetString("PROP_MS_103", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_104() As String
        Get
            Return ResourceManager.GetString("PROP_MS_104", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_105() As String
        Get
            Return ResourceManager.GetString("PROP_MS_105", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_106() As String
        Get
            Return ResourceManager.GetString("PROP_MS_106", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_107() As String
        Get
            Return ResourceManager.GetString("PROP_MS_107", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_108() As String
        Get
            Return ResourceManager.GetString("PROP_MS_108", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_109() As String
        Get
            Return ResourceManager.GetString("PROP_MS_109", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_11() As String
        Get
            Return ResourceManager.GetString("PROP_MS_11", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_110() As String
        Get
            Return ResourceManager.GetString("PROP_MS_110", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_111() As String
        Get
            Return ResourceManager.GetString("PROP_MS_111", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_112() As String
        Get
            Return ResourceManager.GetString("PROP_MS_112", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_113() As String
        Get
            Return ResourceManager.GetString("PROP_MS_113", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_114() As String
        Get
            Return ResourceManager.GetString("PROP_MS_114", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_115() As String
        Get
            Return ResourceManager.GetString("PROP_MS_115", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_116() As String
        Get
            Return ResourceManager.GetString("PROP_MS_116", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_117() As String
        Get
            Return ResourceManager.GetString("PROP_MS_117", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_118() As String
        Get
            Return ResourceManager.GetString("PROP_MS_118", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_119() As String
        Get
            Return ResourceManager.GetString("PROP_MS_119", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_12() As String
        Get
            Return ResourceManager.GetString("PROP_MS_12", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_120() As String
        Get
            Return ResourceManager.GetString("PROP_MS_120", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_121() As String
        Get
            Return ResourceManager.GetString("PROP_MS_121", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_122() As String
        Get
            Return ResourceManager.GetString("PROP_MS_122", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_123() As String
        Get
            Return ResourceManager.GetString("PROP_MS_123", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_124() As String
        Get
            Return ResourceManager.GetString("PROP_MS_124", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_125() As String
        Get
            Return ResourceManager.GetString("PROP_MS_125", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_126() As String
        Get
            Return ResourceManager.GetString("PROP_MS_126", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_127() As String
        Get
            Return ResourceManager.GetString("PROP_MS_127", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_128() As String
        Get
            Return ResourceManager.GetString("PROP_MS_128", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_129() As String
        Get
            Return ResourceManager.GetString("PROP_MS_129", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_13() As String
        Get
            Return ResourceManager.GetString("PROP_MS_13", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_130() As String
        Get
            Return ResourceManager.GetString("PROP_MS_130", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_131() As String
        Get
            Return ResourceManager.GetString("PROP_MS_131", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_132() As String
        Get
            Return ResourceManager.GetString("PROP_MS_132", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_133() As String
        Get
            Return ResourceManager.GetString("PROP_MS_133", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_134() As String
        Get
            Return ResourceManager.GetString("PROP_MS_134", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_135() As String
        Get
            Return ResourceManager.GetString("PROP_MS_135", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_136() As String
        Get
            Return ResourceManager.GetString("PROP_MS_136", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_137() As String
        Get
            Return ResourceManager.GetString("PROP_MS_137", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_138() As String
        Get
            Return ResourceManager.GetString("PROP_MS_138", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_139() As String
        Get
            Return ResourceManager.GetString("PROP_MS_139", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_14() As String
        Get
            Return ResourceManager.GetString("PROP_MS_14", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_140() As String
        Get
            Return ResourceManager.GetString("PROP_MS_140", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_141() As String
        Get
            Return ResourceManager.GetString("PROP_MS_141", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_142() As String
        Get
            Return ResourceManager.GetString("PROP_MS_142", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_143() As String
        Get
            Return ResourceManager.GetString("PROP_MS_143", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_144() As String
        Get
            Return ResourceManager.GetString("PROP_MS_144", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_145() As String
        Get
            Return ResourceManager.GetString("PROP_MS_145", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_146() As String
        Get
            Return ResourceManager.GetString("PROP_MS_146", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_147() As String
        Get
            Return ResourceManager.GetString("PROP_MS_147", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_148() As String
        Get
            Return ResourceManager.GetString("PROP_MS_148", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_149() As String
        Get
            Return ResourceManager.GetString("PROP_MS_149", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_15() As String
        Get
            Return ResourceManager.GetString("PROP_MS_15", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_150() As String
        Get
            Return ResourceManager.GetString("PROP_MS_150", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_151() As String
        Get
            Return ResourceManager.GetString("PROP_MS_151", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_152() As String
        Get
            Return ResourceManager.GetString("PROP_MS_152", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_153() As String
        Get
            Return ResourceManager.GetString("PROP_MS_153", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_154() As String
        Get
            Return ResourceManager.GetString("PROP_MS_154", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_155() As String
        Get
            Return ResourceManager.GetString("PROP_MS_155", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_156() As String
        Get
            Return ResourceManager.GetString("PROP_MS_156", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_157() As String
        Get
            Return ResourceManager.GetString("PROP_MS_157", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_158() As String
        Get
            Return ResourceManager.GetString("PROP_MS_158", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_159() As String
        Get
            Return ResourceManager.GetString("PROP_MS_159", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_16() As String
        Get
            Return ResourceManager.GetString("PROP_MS_16", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_160() As String
        Get
            Return ResourceManager.GetString("PROP_MS_160", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_161() As String
        Get
            Return ResourceManager.GetString("PROP_MS_161", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_162() As String
        Get
            Return ResourceManager.GetString("PROP_MS_162", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_163() As String
        Get
            Return ResourceManager.GetString("PROP_MS_163", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_164() As String
        Get
            Return ResourceManager.GetString("PROP_MS_164", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_165() As String
        Get
            Return ResourceManager.GetString("PROP_MS_165", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_166() As String
        Get
            Return ResourceManager.GetString("PROP_MS_166", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_167() As String
        Get
            Return ResourceManager.GetString("PROP_MS_167", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_168() As String
        Get
            Return ResourceManager.GetString("PROP_MS_168", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_169() As String
        Get
            Return ResourceManager.GetString("PROP_MS_169", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_17() As String
        Get
            Return ResourceManager.GetString("PROP_MS_17", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_170() As String
        Get
            Return ResourceManager.GetString("PROP_MS_170", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_171() As String
        Get
            Return ResourceManager.GetString("PROP_MS_171", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_172() As String
        Get
            Return ResourceManager.GetString("PROP_MS_172", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_173() As String
        Get
            Return ResourceManager.GetString("PROP_MS_173", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_174() As String
        Get
            Return ResourceManager.GetString("PROP_MS_174", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_175() As String
        Get
            Return ResourceManager.GetString("PROP_MS_175", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_176() As String
        Get
            Return ResourceManager.GetString("PROP_MS_176", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_177() As String
        Get
            Return ResourceManager.GetString("PROP_MS_177", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_178() As String
        Get
            Return ResourceManager.GetString("PROP_MS_178", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_179() As String
        Get
            Return ResourceManager.GetString("PROP_MS_179", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_18() As String
        Get
            Return ResourceManager.GetString("PROP_MS_18", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_180() As String
        Get
            Return ResourceManager.GetString("PROP_MS_180", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_181() As String
        Get
            Return ResourceManager.GetString("PROP_MS_181", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_182() As String
        Get
            Return ResourceManager.GetString("PROP_MS_182", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_183() As String
        Get
            Return ResourceManager.GetString("PROP_MS_183", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_184() As String
        Get
            Return ResourceManager.GetString("PROP_MS_184", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_185() As String
        Get
            Return ResourceManager.GetString("PROP_MS_185", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_186() As String
        Get
            Return ResourceManager.GetString("PROP_MS_186", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_187() As String
        Get
            Return ResourceManager.GetString("PROP_MS_187", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_188() As String
        Get
            Return ResourceManager.GetString("PROP_MS_188", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_189() As String
        Get
            Return ResourceManager.GetString("PROP_MS_189", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_19() As String
        Get
            Return ResourceManager.GetString("PROP_MS_19", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_190() As String
        Get
            Return ResourceManager.GetString("PROP_MS_190", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_191() As String
        Get
            Return ResourceManager.GetString("PROP_MS_191", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_192() As String
        Get
            Return ResourceManager.GetString("PROP_MS_192", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_193() As String
        Get
            Return ResourceManager.GetString("PROP_MS_193", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_194() As String
        Get
            Return ResourceManager.GetString("PROP_MS_194", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_195() As String
        Get
            Return ResourceManager.GetString("PROP_MS_195", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_196() As String
        Get
            Return ResourceManager.GetString("PROP_MS_196", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_198() As String
        Get
            Return ResourceManager.GetString("PROP_MS_198", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_199() As String
        Get
            Return ResourceManager.GetString("PROP_MS_199", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_2() As String
        Get
            Return ResourceManager.GetString("PROP_MS_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_20() As String
        Get
            Return ResourceManager.GetString("PROP_MS_20", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_200() As String
        Get
            Return ResourceManager.GetString("PROP_MS_200", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_201() As String
        Get
            Return ResourceManager.GetString("PROP_MS_201", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_202() As String
        Get
            Return ResourceManager.GetString("PROP_MS_202", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_203() As String
        Get
            Return ResourceManager.GetString("PROP_MS_203", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_204() As String
        Get
            Return ResourceManager.GetString("PROP_MS_204", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_205() As String
        Get
            Return ResourceManager.GetString("PROP_MS_205", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_206() As String
        Get
            Return ResourceManager.GetString("PROP_MS_206", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_207() As String
        Get
            Return ResourceManager.GetString("PROP_MS_207", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_208() As String
        Get
            Return ResourceManager.GetString("PROP_MS_208", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_209() As String
        Get
            Return ResourceManager.GetString("PROP_MS_209", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_21() As String
        Get
            Return ResourceManager.GetString("PROP_MS_21", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_2101() As String
        Get
            Return ResourceManager.GetString("PROP_MS_2101", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_211() As String
        Get
            Return ResourceManager.GetString("PROP_MS_211", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_212() As String
        Get
            Return ResourceManager.GetString("PROP_MS_212", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_213() As String
        Get
            Return ResourceManager.GetString("PROP_MS_213", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_214() As String
        Get
            Return ResourceManager.GetString("PROP_MS_214", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_215() As String
        Get
            Return ResourceManager.GetString("PROP_MS_215", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_216() As String
        Get
            Return ResourceManager.GetString("PROP_MS_216", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_217() As String
        Get
            Return ResourceManager.GetString("PROP_MS_217", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_218() As String
        Get
            Return ResourceManager.GetString("PROP_MS_218", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_219() As String
        Get
            Return ResourceManager.GetString("PROP_MS_219", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_22() As String
        Get
            Return ResourceManager.GetString("PROP_MS_22", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_220() As String
        Get
            Return ResourceManager.GetString("PROP_MS_220", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_221() As String
        Get
            Return ResourceManager.GetString("PROP_MS_221", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_222() As String
        Get
            Return ResourceManager.GetString("PROP_MS_222", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_223() As String
        Get
            Return ResourceManager.GetString("PROP_MS_223", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_224() As String
        Get
            Return ResourceManager.GetString("PROP_MS_224", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_225() As String
        Get
            Return ResourceManager.GetString("PROP_MS_225", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_226() As String
        Get
            Return ResourceManager.GetString("PROP_MS_226", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_227() As String
        Get
            Return ResourceManager.GetString("PROP_MS_227", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_228() As String
        Get
            Return ResourceManager.GetString("PROP_MS_228", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_229() As String
        Get
            Return ResourceManager.GetString("PROP_MS_229", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_23() As String
        Get
            Return ResourceManager.GetString("PROP_MS_23", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_230() As String
        Get
            Return ResourceManager.GetString("PROP_MS_230", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_231() As String
        Get
            Return ResourceManager.GetString("PROP_MS_231", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_24() As String
        Get
            Return ResourceManager.GetString("PROP_MS_24", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_25() As String
        Get
            Return ResourceManager.GetString("PROP_MS_25", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_26() As String
        Get
            Return ResourceManager.GetString("PROP_MS_26", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_27() As String
        Get
            Return ResourceManager.GetString("PROP_MS_27", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_28() As String
        Get
            Return ResourceManager.GetString("PROP_MS_28", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_29() As String
        Get
            Return ResourceManager.GetString("PROP_MS_29", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_3() As String
        Get
            Return ResourceManager.GetString("PROP_MS_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_30() As String
        Get
            Return ResourceManager.GetString("PROP_MS_30", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_31() As String
        Get
            Return ResourceManager.GetString("PROP_MS_31", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_32() As String
        Get
            Return ResourceManager.GetString("PROP_MS_32", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_33() As String
        Get
            Return ResourceManager.GetString("PROP_MS_33", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_34() As String
        Get
            Return ResourceManager.GetString("PROP_MS_34", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_35() As String
        Get
            Return ResourceManager.GetString("PROP_MS_35", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_36() As String
        Get
            Return ResourceManager.GetString("PROP_MS_36", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_37() As String
        Get
            Return ResourceManager.GetString("PROP_MS_37", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_38() As String
        Get
            Return ResourceManager.GetString("PROP_MS_38", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_39() As String
        Get
            Return ResourceManager.GetString("PROP_MS_39", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_4() As String
        Get
            Return ResourceManager.GetString("PROP_MS_4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_40() As String
        Get
            Return ResourceManager.GetString("PROP_MS_40", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_41() As String
        Get
            Return ResourceManager.GetString("PROP_MS_41", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_42() As String
        Get
            Return ResourceManager.GetString("PROP_MS_42", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_43() As String
        Get
            Return ResourceManager.GetString("PROP_MS_43", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_44() As String
        Get
            Return ResourceManager.GetString("PROP_MS_44", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_45() As String
        Get
            Return ResourceManager.GetString("PROP_MS_45", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_46() As String
        Get
            Return ResourceManager.GetString("PROP_MS_46", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_47() As String
        Get
            Return ResourceManager.GetString("PROP_MS_47", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_48() As String
        Get
            Return ResourceManager.GetString("PROP_MS_48", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_49() As String
        Get
            Return ResourceManager.GetString("PROP_MS_49", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_5() As String
        Get
            Return ResourceManager.GetString("PROP_MS_5", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_50() As String
        Get
            Return ResourceManager.GetString("PROP_MS_50", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_51() As String
        Get
            Return ResourceManager.GetString("PROP_MS_51", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_52() As String
        Get
            Return ResourceManager.GetString("PROP_MS_52", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_53() As String
        Get
            Return ResourceManager.GetString("PROP_MS_53", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_54() As String
        Get
            Return ResourceManager.GetString("PROP_MS_54", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_55() As String
        Get
            Return ResourceManager.GetString("PROP_MS_55", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_56() As String
        Get
            Return ResourceManager.GetString("PROP_MS_56", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_57() As String
        Get
            Return ResourceManager.GetString("PROP_MS_57", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_58() As String
        Get
            Return ResourceManager.GetString("PROP_MS_58", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_59() As String
        Get
            Return ResourceManager.GetString("PROP_MS_59", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_6() As String
        Get
            Return ResourceManager.GetString("PROP_MS_6", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_60() As String
        Get
            Return ResourceManager.GetString("PROP_MS_60", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_61() As String
        Get
            Return ResourceManager.GetString("PROP_MS_61", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_62() As String
        Get
            Return ResourceManager.GetString("PROP_MS_62", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_63() As String
        Get
            Return ResourceManager.GetString("PROP_MS_63", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_64() As String
        Get
            Return ResourceManager.GetString("PROP_MS_64", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_65() As String
        Get
            Return ResourceManager.GetString("PROP_MS_65", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_66() As String
        Get
            Return ResourceManager.GetString("PROP_MS_66", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_67() As String
        Get
            Return ResourceManager.GetString("PROP_MS_67", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_68() As String
        Get
            Return ResourceManager.GetString("PROP_MS_68", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_69() As String
        Get
            Return ResourceManager.GetString("PROP_MS_69", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_7() As String
        Get
            Return ResourceManager.GetString("PROP_MS_7", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_70() As String
        Get
            Return ResourceManager.GetString("PROP_MS_70", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_71() As String
        Get
            Return ResourceManager.GetString("PROP_MS_71", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_72() As String
        Get
            Return ResourceManager.GetString("PROP_MS_72", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_73() As String
        Get
            Return ResourceManager.GetString("PROP_MS_73", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_74() As String
        Get
            Return ResourceManager.GetString("PROP_MS_74", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_75() As String
        Get
            Return ResourceManager.GetString("PROP_MS_75", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_76() As String
        Get
            Return ResourceManager.GetString("PROP_MS_76", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_77() As String
        Get
            Return ResourceManager.GetString("PROP_MS_77", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_78() As String
        Get
            Return ResourceManager.GetString("PROP_MS_78", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_79() As String
        Get
            Return ResourceManager.GetString("PROP_MS_79", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_8() As String
        Get
            Return ResourceManager.GetString("PROP_MS_8", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_80() As String
        Get
            Return ResourceManager.GetString("PROP_MS_80", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_81() As String
        Get
            Return ResourceManager.GetString("PROP_MS_81", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_82() As String
        Get
            Return ResourceManager.GetString("PROP_MS_82", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_83() As String
        Get
            Return ResourceManager.GetString("PROP_MS_83", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_84() As String
        Get
            Return ResourceManager.GetString("PROP_MS_84", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_85() As String
        Get
            Return ResourceManager.GetString("PROP_MS_85", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_86() As String
        Get
            Return ResourceManager.GetString("PROP_MS_86", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_87() As String
        Get
            Return ResourceManager.GetString("PROP_MS_87", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_88() As String
        Get
            Return ResourceManager.GetString("PROP_MS_88", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_89() As String
        Get
            Return ResourceManager.GetString("PROP_MS_89", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_9() As String
        Get
            Return ResourceManager.GetString("PROP_MS_9", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_90() As String
        Get
            Return ResourceManager.GetString("PROP_MS_90", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_91() As String
        Get
            Return ResourceManager.GetString("PROP_MS_91", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_92() As String
        Get
            Return ResourceManager.GetString("PROP_MS_92", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_93() As String
        Get
            Return ResourceManager.GetString("PROP_MS_93", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_94() As String
        Get
            Return ResourceManager.GetString("PROP_MS_94", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_95() As String
        Get
            Return ResourceManager.GetString("PROP_MS_95", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_96() As String
        Get
            Return ResourceManager.GetString("PROP_MS_96", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_97() As String
        Get
            Return ResourceManager.GetString("PROP_MS_97", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_98() As String
        Get
            Return ResourceManager.GetString("PROP_MS_98", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_MS_99() As String
        Get
            Return ResourceManager.GetString("PROP_MS_99", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_OP_0() As String
        Get
            Return ResourceManager.GetString("PROP_OP_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_OP_1() As String
        Get
            Return ResourceManager.GetString("PROP_OP_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_OP_2() As String
        Get
            Return ResourceManager.GetString("PROP_OP_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_OP_3() As String
        Get
            Return ResourceManager.GetString("PROP_OP_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_OP_4() As String
        Get
            Return ResourceManager.GetString("PROP_OP_4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_OP_5() As String
        Get
            Return ResourceManager.GetString("PROP_OP_5", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_OP_6() As String
        Get
            Return ResourceManager.GetString("PROP_OP_6", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PF_0() As String
        Get
            Return ResourceManager.GetString("PROP_PF_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PF_1() As String
        Get
            Return ResourceManager.GetString("PROP_PF_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PF_2() As String
        Get
            Return ResourceManager.GetString("PROP_PF_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PF_3() As String
        Get
            Return ResourceManager.GetString("PROP_PF_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PF_4() As String
        Get
            Return ResourceManager.GetString("PROP_PF_4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PF_5() As String
        Get
            Return ResourceManager.GetString("PROP_PF_5", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PF_6() As String
        Get
            Return ResourceManager.GetString("PROP_PF_6", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PF_7() As String
        Get
            Return ResourceManager.GetString("PROP_PF_7", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PF_8() As String
        Get
            Return ResourceManager.GetString("PROP_PF_8", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PS_0() As String
        Get
            Return ResourceManager.GetString("PROP_PS_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PS_1() As String
        Get
            Return ResourceManager.GetString("PROP_PS_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PS_2() As String
        Get
            Return ResourceManager.GetString("PROP_PS_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PS_3() As String
        Get
            Return ResourceManager.GetString("PROP_PS_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PS_4() As String
        Get
            Return ResourceManager.GetString("PROP_PS_4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PS_5() As String
        Get
            Return ResourceManager.GetString("PROP_PS_5", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PS_6() As String
        Get
            Return ResourceManager.GetString("PROP_PS_6", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PS_7() As String
        Get
            Return ResourceManager.GetString("PROP_PS_7", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PU_0() As String
        Get
            Return ResourceManager.GetString("PROP_PU_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PU_1() As String
        Get
            Return ResourceManager.GetString("PROP_PU_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PU_2() As String
        Get
            Return ResourceManager.GetString("PROP_PU_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_PU_3() As String
        Get
            Return ResourceManager.GetString("PROP_PU_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RA_0() As String
        Get
            Return ResourceManager.GetString("PROP_RA_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RA_1() As String
        Get
            Return ResourceManager.GetString("PROP_RA_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RA_2() As String
        Get
            Return ResourceManager.GetString("PROP_RA_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RA_3() As String
        Get
            Return ResourceManager.GetString("PROP_RA_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RA_4() As String
        Get
            Return ResourceManager.GetString("PROP_RA_4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RF_0() As String
        Get
            Return ResourceManager.GetString("PROP_RF_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RF_1() As String
        Get
            Return ResourceManager.GetString("PROP_RF_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RF_2() As String
        Get
            Return ResourceManager.GetString("PROP_RF_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RF_3() As String
        Get
            Return ResourceManager.GetString("PROP_RF_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RF_4() As String
        Get
            Return ResourceManager.GetString("PROP_RF_4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RF_5() As String
        Get
            Return ResourceManager.GetString("PROP_RF_5", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RF_6() As String
        Get
            Return ResourceManager.GetString("PROP_RF_6", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RY_0() As String
        Get
            Return ResourceManager.GetString("PROP_RY_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RY_1() As String
        Get
            Return ResourceManager.GetString("PROP_RY_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RY_2() As String
        Get
            Return ResourceManager.GetString("PROP_RY_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RY_3() As String
        Get
            Return ResourceManager.GetString("PROP_RY_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RY_4() As String
        Get
            Return ResourceManager.GetString("PROP_RY_4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RY_5() As String
        Get
            Return ResourceManager.GetString("PROP_RY_5", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_RY_6() As String
        Get
            Return ResourceManager.GetString("PROP_RY_6", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SC_0() As String
        Get
            Return ResourceManager.GetString("PROP_SC_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SC_1() As String
        Get
            Return ResourceManager.GetString("PROP_SC_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SC_10() As String
        Get
            Return ResourceManager.GetString("PROP_SC_10", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SC_11() As String
        Get
            Return ResourceManager.GetString("PROP_SC_11", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SC_12() As String
        Get
            Return ResourceManager.GetString("PROP_SC_12", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SC_13() As String
        Get
            Return ResourceManager.GetString("PROP_SC_13", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SC_2() As String
        Get
            Return ResourceManager.GetString("PROP_SC_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SC_3() As String
        Get
            Return ResourceManager.GetString("PROP_SC_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SC_4() As String
        Get
            Return ResourceManager.GetString("PROP_SC_4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SC_5() As String
        Get
            Return ResourceManager.GetString("PROP_SC_5", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SC_6() As String
        Get
            Return ResourceManager.GetString("PROP_SC_6", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SC_7() As String
        Get
            Return ResourceManager.GetString("PROP_SC_7", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SC_8() As String
        Get
            Return ResourceManager.GetString("PROP_SC_8", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SC_9() As String
        Get
            Return ResourceManager.GetString("PROP_SC_9", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SP_1() As String
        Get
            Return ResourceManager.GetString("PROP_SP_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SP_2() As String
        Get
            Return ResourceManager.GetString("PROP_SP_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SS_0() As String
        Get
            Return ResourceManager.GetString("PROP_SS_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SS_1() As String
        Get
            Return ResourceManager.GetString("PROP_SS_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SS_2() As String
        Get
            Return ResourceManager.GetString("PROP_SS_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SV_0() As String
        Get
            Return ResourceManager.GetString("PROP_SV_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_SV_1() As String
        Get
            Return ResourceManager.GetString("PROP_SV_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_TK_0() As String
        Get
            Return ResourceManager.GetString("PROP_TK_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_TK_1() As String
        Get
            Return ResourceManager.GetString("PROP_TK_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_TK_2() As String
        Get
            Return ResourceManager.GetString("PROP_TK_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_TU_0() As String
        Get
            Return ResourceManager.GetString("PROP_TU_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_TU_1() As String
        Get
            Return ResourceManager.GetString("PROP_TU_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_TU_2() As String
        Get
            Return ResourceManager.GetString("PROP_TU_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_TU_3() As String
        Get
            Return ResourceManager.GetString("PROP_TU_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_TU_4() As String
        Get
            Return ResourceManager.GetString("PROP_TU_4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_VA_0() As String
        Get
            Return ResourceManager.GetString("PROP_VA_0", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_VA_1() As String
        Get
            Return ResourceManager.GetString("PROP_VA_1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_VA_2() As String
        Get
            Return ResourceManager.GetString("PROP_VA_2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_VA_3() As String
        Get
            Return ResourceManager.GetString("PROP_VA_3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_VA_4() As String
        Get
            Return ResourceManager.GetString("PROP_VA_4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property PROP_VA_5() As String
        Get
            Return ResourceManager.GetString("PROP_VA_5", resourceCulture)
        End Get
    End Property
End Class
