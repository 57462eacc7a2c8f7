Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("PayLTool.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property ENG1() As String
            Get
                Return ResourceManager.GetString("ENG1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG10() As String
            Get
                Return ResourceManager.GetString("ENG10", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG11() As String
            Get
                Return ResourceManager.GetString("ENG11", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG12() As String
            Get
                Return ResourceManager.GetString("ENG12", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG13() As String
            Get
                Return ResourceManager.GetString("ENG13", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG14() As String
            Get
                Return ResourceManager.GetString("ENG14", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG15() As String
            Get
                Return ResourceManager.GetString("ENG15", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG16() As String
            Get
                Return ResourceManager.GetString("ENG16", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG17() As String
            Get
                Return ResourceManager.GetString("ENG17", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG18() As String
            Get
                Return ResourceManager.GetString("ENG18", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG19() As String
            Get
                Return ResourceManager.GetString("ENG19", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2() As String
            Get
                Return ResourceManager.GetString("ENG2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG20() As String
            Get
                Return ResourceManager.GetString("ENG20", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2000() As String
            Get
                Return ResourceManager.GetString("ENG2000", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2001() As String
            Get
                Return ResourceManager.GetString("ENG2001", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2002() As String
            Get
                Return ResourceManager.GetString("ENG2002", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2003() As String
            Get
                Return ResourceManager.GetString("ENG2003", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2004() As String
            Get
                Return ResourceManager.GetString("ENG2004", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2005() As String
            Get
                Return ResourceManager.GetString("ENG2005", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2006() As String
            Get
                Return ResourceManager.GetString("ENG2006", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2007() As String
            Get
                Return ResourceManager.GetString("ENG2007", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2008() As String
            Get
                Return ResourceManager.GetString("ENG2008", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2009() As String
            Get
                Return ResourceManager.GetString("ENG2009", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2010() As String
            Get
                Return ResourceManager.GetString("ENG2010", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2011() As String
            Get
                Return ResourceManager.GetString("ENG2011", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2012() As String
            Get
                Return ResourceManager.GetString("ENG2012", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2013() As String
            Get
                Return ResourceManager.GetString("ENG2013", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2014() As String
            Get
                Return ResourceManager.GetString("ENG2014", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2015() As String
            Get
                Return ResourceManager.GetString("ENG2015", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2016() As String
            Get
                Return ResourceManager.GetString("ENG2016", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2017() As String
            Get
                Return ResourceManager.GetString("ENG2017", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2018() As String
            Get
                Return ResourceManager.GetString("ENG2018", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2019() As String
            Get
                Return ResourceManager.GetString("ENG2019", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2020() As String
            Get
                Return ResourceManager.GetString("ENG2020", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2021() As String
            Get
                Return ResourceManager.GetString("ENG2021", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2022() As String
            Get
                Return ResourceManager.GetString("ENG2022", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2023() As String
            Get
                Return ResourceManager.GetString("ENG2023", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2024() As String
            Get
                Return ResourceManager.GetString("ENG2024", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2025() As String
            Get
                Return ResourceManager.GetString("ENG2025", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2026() As String
            Get
                Return ResourceManager.GetString("ENG2026", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2027() As String
            Get
                Return ResourceManager.GetString("ENG2027", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2028() As String
            Get
                Return ResourceManager.GetString("ENG2028", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2029() As String
            Get
                Return ResourceManager.GetString("ENG2029", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2030() As String
            Get
                Return ResourceManager.GetString("ENG2030", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2031() As String
            Get
                Return ResourceManager.GetString("ENG2031", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2032() As String
            Get
                Return ResourceManager.GetString("ENG2032", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2033() As String
            Get
                Return ResourceManager.GetString("ENG2033", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2034() As String
            Get
                Return ResourceManager.GetString("ENG2034", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2035() As String
            Get
                Return ResourceManager.GetString("ENG2035", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2036() As String
            Get
                Return ResourceManager.GetString("ENG2036", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2037() As String
            Get
                Return ResourceManager.GetString("ENG2037", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2038() As String
            Get
                Return ResourceManager.GetString("ENG2038", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2039() As String
            Get
                Return ResourceManager.GetString("ENG2039", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2040() As String
            Get
                Return ResourceManager.GetString("ENG2040", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2041() As String
            Get
                Return ResourceManager.GetString("ENG2041", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2042() As String
            Get
                Return ResourceManager.GetString("ENG2042", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2043() As String
            Get
                Return ResourceManager.GetString("ENG2043", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2044() As String
            Get
                Return ResourceManager.GetString("ENG2044", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2045() As String
            Get
                Return ResourceManager.GetString("ENG2045", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2046() As String
            Get
                Return ResourceManager.GetString("ENG2046", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2047() As String
            Get
                Return ResourceManager.GetString("ENG2047", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2048() As String
            Get
                Return ResourceManager.GetString("ENG2048", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2049() As String
            Get
                Return ResourceManager.GetString("ENG2049", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2050() As String
            Get
                Return ResourceManager.GetString("ENG2050", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2051() As String
            Get
                Return ResourceManager.GetString("ENG2051", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2052() As String
            Get
                Return ResourceManager.GetString("ENG2052", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2053() As String
            Get
                Return ResourceManager.GetString("ENG2053", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2054() As String
            Get
                Return ResourceManager.GetString("ENG2054", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2055() As String
            Get
                Return ResourceManager.GetString("ENG2055", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2056() As String
            Get
                Return ResourceManager.GetString("ENG2056", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2057() As String
            Get
                Return ResourceManager.GetString("ENG2057", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2058() As String
            Get
                Return ResourceManager.GetString("ENG2058", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2059() As String
            Get
                Return ResourceManager.GetString("ENG2059", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2060() As String
            Get
                Return ResourceManager.GetString("ENG2060", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2061() As String
            Get
                Return ResourceManager.GetString("ENG2061", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2062() As String
            Get
                Return ResourceManager.GetString("ENG2062", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2063() As String
            Get
                Return ResourceManager.GetString("ENG2063", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2064() As String
            Get
                Return ResourceManager.GetString("ENG2064", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2065() As String
            Get
                Return ResourceManager.GetString("ENG2065", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2066() As String
            Get
                Return ResourceManager.GetString("ENG2066", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2067() As String
            Get
                Return ResourceManager.GetString("ENG2067", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2068() As String
            Get
                Return ResourceManager.GetString("ENG2068", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2069() As String
            Get
                Return ResourceManager.GetString("ENG2069", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG207() As String
            Get
                Return ResourceManager.GetString("ENG207", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2070() As String
            Get
                Return ResourceManager.GetString("ENG2070", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2071() As String
            Get
                Return ResourceManager.GetString("ENG2071", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2072() As String
            Get
                Return ResourceManager.GetString("ENG2072", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2073() As String
            Get
                Return ResourceManager.GetString("ENG2073", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2074() As String
            Get
                Return ResourceManager.GetString("ENG2074", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2075() As String
            Get
                Return ResourceManager.GetString("ENG2075", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2076() As String
            Get
                Return ResourceManager.GetString("ENG2076", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2077() As String
            Get
                Return ResourceManager.GetString("ENG2077", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2078() As String
            Get
                Return ResourceManager.GetString("ENG2078", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2079() As String
            Get
                Return ResourceManager.GetString("ENG2079", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG208() As String
            Get
                Return ResourceManager.GetString("ENG208", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG2080() As String
            Get
                Return ResourceManager.GetString("ENG2080", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG209() As String
            Get
                Return ResourceManager.GetString("ENG209", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG21() As String
            Get
                Return ResourceManager.GetString("ENG21", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG210() As String
            Get
                Return ResourceManager.GetString("ENG210", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG211() As String
            Get
                Return ResourceManager.GetString("ENG211", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG22() As String
            Get
                Return ResourceManager.GetString("ENG22", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG23() As String
            Get
                Return ResourceManager.GetString("ENG23", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG24() As String
            Get
                Return ResourceManager.GetString("ENG24", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG25() As String
            Get
                Return ResourceManager.GetString("ENG25", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG26() As String
            Get
                Return ResourceManager.GetString("ENG26", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG27() As String
            Get
                Return ResourceManager.GetString("ENG27", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG28() As String
            Get
                Return ResourceManager.GetString("ENG28", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG29() As String
            Get
                Return ResourceManager.GetString("ENG29", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG3() As String
            Get
                Return ResourceManager.GetString("ENG3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG30() As String
            Get
                Return ResourceManager.GetString("ENG30", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG31() As String
            Get
                Return ResourceManager.GetString("ENG31", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG32() As String
            Get
                Return ResourceManager.GetString("ENG32", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG33() As String
            Get
                Return ResourceManager.GetString("ENG33", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG34() As String
            Get
                Return ResourceManager.GetString("ENG34", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG35() As String
            Get
                Return ResourceManager.GetString("ENG35", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG36() As String
            Get
                Return ResourceManager.GetString("ENG36", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG37() As String
            Get
                Return ResourceManager.GetString("ENG37", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG38() As String
            Get
                Return ResourceManager.GetString("ENG38", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG39() As String
            Get
                Return ResourceManager.GetString("ENG39", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG4() As String
            Get
                Return ResourceManager.GetString("ENG4", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG40() As String
            Get
                Return ResourceManager.GetString("ENG40", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG41() As String
            Get
                Return ResourceManager.GetString("ENG41", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG42() As String
            Get
                Return ResourceManager.GetString("ENG42", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG43() As String
            Get
                Return ResourceManager.GetString("ENG43", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG44() As String
            Get
                Return ResourceManager.GetString("ENG44", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG45() As String
            Get
                Return ResourceManager.GetString("ENG45", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG46() As String
            Get
                Return ResourceManager.GetString("ENG46", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG47() As String
            Get
                Return ResourceManager.GetString("ENG47", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG48() As String
            Get
                Return ResourceManager.GetString("ENG48", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG49() As String
            Get
                Return ResourceManager.GetString("ENG49", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG5() As String
            Get
                Return ResourceManager.GetString("ENG5", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG50() As String
            Get
                Return ResourceManager.GetString("ENG50", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG51() As String
            Get
                Return ResourceManager.GetString("ENG51", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG52() As String
            Get
                Return ResourceManager.GetString("ENG52", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG53() As String
            Get
                Return ResourceManager.GetString("ENG53", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG54() As String
            Get
                Return ResourceManager.GetString("ENG54", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG55() As String
            Get
                Return ResourceManager.GetString("ENG55", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG56() As String
            Get
                Return ResourceManager.GetString("ENG56", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG57() As String
            Get
                Return ResourceManager.GetString("ENG57", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG58() As String
            Get
                Return ResourceManager.GetString("ENG58", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG6() As String
            Get
                Return ResourceManager.GetString("ENG6", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG60() As String
            Get
                Return ResourceManager.GetString("ENG60", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG61() As String
            Get
                Return ResourceManager.GetString("ENG61", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG62() As String
            Get
                Return ResourceManager.GetString("ENG62", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG63() As String
            Get
                Return ResourceManager.GetString("ENG63", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG64() As String
            Get
                Return ResourceManager.GetString("ENG64", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG65() As String
            Get
                Return ResourceManager.GetString("ENG65", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG66() As String
            Get
                Return ResourceManager.GetString("ENG66", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG67() As String
            Get
                Return ResourceManager.GetString("ENG67", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG68() As String
            Get
                Return ResourceManager.GetString("ENG68", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG69() As String
            Get
                Return ResourceManager.GetString("ENG69", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG7() As String
            Get
                Return ResourceManager.GetString("ENG7", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG70() As String
            Get
                Return ResourceManager.GetString("ENG70", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG71() As String
            Get
                Return ResourceManager.GetString("ENG71", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG72() As String
            Get
                Return ResourceManager.GetString("ENG72", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG73() As String
            Get
                Return ResourceManager.GetString("ENG73", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG74() As String
            Get
                Return ResourceManager.GetString("ENG74", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG75() As String
            Get
                Return ResourceManager.GetString("ENG75", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG76() As String
            Get
                Return ResourceManager.GetString("ENG76", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG77() As String
            Get
                Return ResourceManager.GetString("ENG77", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG78() As String
            Get
                Return ResourceManager.GetString("ENG78", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG79() As String
            Get
                Return ResourceManager.GetString("ENG79", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG8() As String
            Get
                Return ResourceManager.GetString("ENG8", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG80() As String
            Get
                Return ResourceManager.GetString("ENG80", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG81() As String
            Get
                Return ResourceManager.GetString("ENG81", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG82() As String
            Get
                Return ResourceManager.GetString("ENG82", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG83() As String
            Get
                Return ResourceManager.GetString("ENG83", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG84() As String
            Get
                Return ResourceManager.GetString("ENG84", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG85() As String
            Get
                Return ResourceManager.GetString("ENG85", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG86() As String
            Get
                Return ResourceManager.GetString("ENG86", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG87() As String
            Get
                Return ResourceManager.GetString("ENG87", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG88() As String
            Get
                Return ResourceManager.GetString("ENG88", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG89() As String
            Get
                Return ResourceManager.GetString("ENG89", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG9() As String
            Get
                Return ResourceManager.GetString("ENG9", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG90() As String
            Get
                Return ResourceManager.GetString("ENG90", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG91() As String
            Get
                Return ResourceManager.GetString("ENG91", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG92() As String
            Get
                Return ResourceManager.GetString("ENG92", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG93() As String
            Get
                Return ResourceManager.GetString("ENG93", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENG94() As String
            Get
                Return ResourceManager.GetString("ENG94", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Expr1() As String
            Get
                Return ResourceManager.GetString("Expr1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA1() As String
            Get
                Return ResourceManager.GetString("FRA1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA10() As String
            Get
                Return ResourceManager.GetString("FRA10", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA11() As String
            Get
                Return ResourceManager.GetString("FRA11", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA12() As String
            Get
                Return ResourceManager.GetString("FRA12", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA13() As String
            Get
                Return ResourceManager.GetString("FRA13", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA14() As String
            Get
                Return ResourceManager.GetString("FRA14", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA15() As String
            Get
                Return ResourceManager.GetString("FRA15", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA16() As String
            Get
                Return ResourceManager.GetString("FRA16", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA17() As String
            Get
                Return ResourceManager.GetString("FRA17", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA18() As String
            Get
                Return ResourceManager.GetString("FRA18", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA19() As String
            Get
                Return ResourceManager.GetString("FRA19", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2() As String
            Get
                Return ResourceManager.GetString("FRA2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA20() As String
            Get
                Return ResourceManager.GetString("FRA20", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2000() As String
            Get
                Return ResourceManager.GetString("FRA2000", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2001() As String
            Get
                Return ResourceManager.GetString("FRA2001", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2002() As String
            Get
                Return ResourceManager.GetString("FRA2002", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2003() As String
            Get
                Return ResourceManager.GetString("FRA2003", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2004() As String
            Get
                Return ResourceManager.GetString("FRA2004", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2005() As String
            Get
                Return ResourceManager.GetString("FRA2005", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2006() As String
            Get
                Return ResourceManager.GetString("FRA2006", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2007() As String
            Get
                Return ResourceManager.GetString("FRA2007", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2008() As String
            Get
                Return ResourceManager.GetString("FRA2008", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2009() As String
            Get
                Return ResourceManager.GetString("FRA2009", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2010() As String
            Get
                Return ResourceManager.GetString("FRA2010", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2011() As String
            Get
                Return ResourceManager.GetString("FRA2011", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2012() As String
            Get
                Return ResourceManager.GetString("FRA2012", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2013() As String
            Get
                Return ResourceManager.GetString("FRA2013", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2014() As String
            Get
                Return ResourceManager.GetString("FRA2014", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2015() As String
            Get
                Return ResourceManager.GetString("FRA2015", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2016() As String
            Get
                Return ResourceManager.GetString("FRA2016", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2017() As String
            Get
                Return ResourceManager.GetString("FRA2017", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2018() As String
            Get
                Return ResourceManager.GetString("FRA2018", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2019() As String
            Get
                Return ResourceManager.GetString("FRA2019", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2020() As String
            Get
                Return ResourceManager.GetString("FRA2020", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2021() As String
            Get
                Return ResourceManager.GetString("FRA2021", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2022() As String
            Get
                Return ResourceManager.GetString("FRA2022", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2023() As String
            Get
                Return ResourceManager.GetString("FRA2023", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2024() As String
            Get
                Return ResourceManager.GetString("FRA2024", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2025() As String
            Get
                Return ResourceManager.GetString("FRA2025", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2026() As String
            Get
                Return ResourceManager.GetString("FRA2026", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2027() As String
            Get
                Return ResourceManager.GetString("FRA2027", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2028() As String
            Get
                Return ResourceManager.GetString("FRA2028", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2029() As String
            Get
                Return ResourceManager.GetString("FRA2029", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2030() As String
            Get
                Return ResourceManager.GetString("FRA2030", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2031() As String
            Get
                Return ResourceManager.GetString("FRA2031", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2032() As String
            Get
                Return ResourceManager.GetString("FRA2032", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2033() As String
            Get
                Return ResourceManager.GetString("FRA2033", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2034() As String
            Get
                Return ResourceManager.GetString("FRA2034", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2035() As String
            Get
                Return ResourceManager.GetString("FRA2035", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2036() As String
            Get
                Return ResourceManager.GetString("FRA2036", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2037() As String
            Get
                Return ResourceManager.GetString("FRA2037", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2038() As String
            Get
                Return ResourceManager.GetString("FRA2038", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2039() As String
            Get
                Return ResourceManager.GetString("FRA2039", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2040() As String
            Get
                Return ResourceManager.GetString("FRA2040", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2041() As String
            Get
                Return ResourceManager.GetString("FRA2041", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2042() As String
            Get
                Return ResourceManager.GetString("FRA2042", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2043() As String
            Get
                Return ResourceManager.GetString("FRA2043", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2044() As String
            Get
                Return ResourceManager.GetString("FRA2044", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2045() As String
            Get
                Return ResourceManager.GetString("FRA2045", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2046() As String
            Get
                Return ResourceManager.GetString("FRA2046", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2047() As String
            Get
                Return ResourceManager.GetString("FRA2047", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2048() As String
            Get
                Return ResourceManager.GetString("FRA2048", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2049() As String
            Get
                Return ResourceManager.GetString("FRA2049", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2050() As String
            Get
                Return ResourceManager.GetString("FRA2050", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2051() As String
            Get
                Return ResourceManager.GetString("FRA2051", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2052() As String
            Get
                Return ResourceManager.GetString("FRA2052", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2053() As String
            Get
                Return ResourceManager.GetString("FRA2053", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2054() As String
            Get
                Return ResourceManager.GetString("FRA2054", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2055() As String
            Get
                Return ResourceManager.GetString("FRA2055", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2056() As String
            Get
                Return ResourceManager.GetString("FRA2056", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2057() As String
            Get
                Return ResourceManager.GetString("FRA2057", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2058() As String
            Get
                Return ResourceManager.GetString("FRA2058", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2059() As String
            Get
                Return ResourceManager.GetString("FRA2059", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2060() As String
            Get
                Return ResourceManager.GetString("FRA2060", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2061() As String
            Get
                Return ResourceManager.GetString("FRA2061", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2062() As String
            Get
                Return ResourceManager.GetString("FRA2062", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2063() As String
            Get
                Return ResourceManager.GetString("FRA2063", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2064() As String
            Get
                Return ResourceManager.GetString("FRA2064", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2065() As String
            Get
                Return ResourceManager.GetString("FRA2065", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2066() As String
            Get
                Return ResourceManager.GetString("FRA2066", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA2067() As String
            Get
                Return ResourceManager.GetString("FRA2067", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA208() As String
            Get
                Return ResourceManager.GetString("FRA208", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA21() As String
            Get
                Return ResourceManager.GetString("FRA21", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA22() As String
            Get
                Return ResourceManager.GetString("FRA22", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA23() As String
            Get
                Return ResourceManager.GetString("FRA23", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA24() As String
            Get
                Return ResourceManager.GetString("FRA24", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA25() As String
            Get
                Return ResourceManager.GetString("FRA25", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA26() As String
            Get
                Return ResourceManager.GetString("FRA26", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA27() As String
            Get
                Return ResourceManager.GetString("FRA27", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA28() As String
            Get
                Return ResourceManager.GetString("FRA28", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA29() As String
            Get
                Return ResourceManager.GetString("FRA29", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA3() As String
            Get
                Return ResourceManager.GetString("FRA3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA30() As String
            Get
                Return ResourceManager.GetString("FRA30", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA31() As String
            Get
                Return ResourceManager.GetString("FRA31", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA32() As String
            Get
                Return ResourceManager.GetString("FRA32", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA33() As String
            Get
                Return ResourceManager.GetString("FRA33", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA34() As String
            Get
                Return ResourceManager.GetString("FRA34", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA35() As String
            Get
                Return ResourceManager.GetString("FRA35", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA36() As String
            Get
                Return ResourceManager.GetString("FRA36", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA37() As String
            Get
                Return ResourceManager.GetString("FRA37", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA38() As String
            Get
                Return ResourceManager.GetString("FRA38", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA39() As String
            Get
                Return ResourceManager.GetString("FRA39", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA4() As String
            Get
                Return ResourceManager.GetString("FRA4", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA40() As String
            Get
                Return ResourceManager.GetString("FRA40", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA41() As String
            Get
                Return ResourceManager.GetString("FRA41", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA42() As String
            Get
                Return ResourceManager.GetString("FRA42", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA43() As String
            Get
                Return ResourceManager.GetString("FRA43", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA44() As String
            Get
                Return ResourceManager.GetString("FRA44", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA45() As String
            Get
                Return ResourceManager.GetString("FRA45", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA46() As String
            Get
                Return ResourceManager.GetString("FRA46", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA47() As String
            Get
                Return ResourceManager.GetString("FRA47", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA48() As String
            Get
                Return ResourceManager.GetString("FRA48", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA49() As String
            Get
                Return ResourceManager.GetString("FRA49", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA5() As String
            Get
                Return ResourceManager.GetString("FRA5", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA50() As String
            Get
                Return ResourceManager.GetString("FRA50", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA51() As String
            Get
                Return ResourceManager.GetString("FRA51", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA52() As String
            Get
                Return ResourceManager.GetString("FRA52", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA53() As String
            Get
                Return ResourceManager.GetString("FRA53", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA54() As String
            Get
                Return ResourceManager.GetString("FRA54", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA55() As String
            Get
                Return ResourceManager.GetString("FRA55", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA56() As String
            Get
                Return ResourceManager.GetString("FRA56", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA57() As String
            Get
                Return ResourceManager.GetString("FRA57", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA58() As String
            Get
                Return ResourceManager.GetString("FRA58", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA6() As String
            Get
                Return ResourceManager.GetString("FRA6", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA60() As String
            Get
                Return ResourceManager.GetString("FRA60", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA61() As String
            Get
                Return ResourceManager.GetString("FRA61", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA62() As String
            Get
                Return ResourceManager.GetString("FRA62", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA63() As String
            Get
                Return ResourceManager.GetString("FRA63", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA64() As String
            Get
                Return ResourceManager.GetString("FRA64", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA65() As String
            Get
                Return ResourceManager.GetString("FRA65", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA66() As String
            Get
                Return ResourceManager.GetString("FRA66", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA67() As String
            Get
                Return ResourceManager.GetString("FRA67", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA68() As String
            Get
                Return ResourceManager.GetString("FRA68", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA69() As String
            Get
                Return ResourceManager.GetString("FRA69", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA7() As String
            Get
                Return ResourceManager.GetString("FRA7", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA70() As String
            Get
                Return ResourceManager.GetString("FRA70", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA71() As String
            Get
                Return ResourceManager.GetString("FRA71", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA72() As String
            Get
                Return ResourceManager.GetString("FRA72", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA73() As String
            Get
                Return ResourceManager.GetString("FRA73", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA74() As String
            Get
                Return ResourceManager.GetString("FRA74", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA75() As String
            Get
                Return ResourceManager.GetString("FRA75", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA76() As String
            Get
                Return ResourceManager.GetString("FRA76", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA77() As String
            Get
                Return ResourceManager.GetString("FRA77", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA78() As String
            Get
                Return ResourceManager.GetString("FRA78", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA79() As String
            Get
                Return ResourceManager.GetString("FRA79", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA8() As String
            Get
                Return ResourceManager.GetString("FRA8", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA80() As String
            Get
                Return ResourceManager.GetString("FRA80", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA81() As String
            Get
                Return ResourceManager.GetString("FRA81", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA82() As String
            Get
                Return ResourceManager.GetString("FRA82", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA83() As String
            Get
                Return ResourceManager.GetString("FRA83", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA84() As String
            Get
                Return ResourceManager.GetString("FRA84", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA85() As String
            Get
                Return ResourceManager.GetString("FRA85", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA86() As String
            Get
                Return ResourceManager.GetString("FRA86", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA87() As String
            Get
                Return ResourceManager.GetString("FRA87", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA88() As String
            Get
                Return ResourceManager.GetString("FRA88", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA89() As String
            Get
                Return ResourceManager.GetString("FRA89", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA9() As String
            Get
                Return ResourceManager.GetString("FRA9", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA90() As String
            Get
                Return ResourceManager.GetString("FRA90", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA91() As String
            Get
                Return ResourceManager.GetString("FRA91", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA92() As String
            Get
                Return ResourceManager.GetString("FRA92", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA93() As String
            Get
                Return ResourceManager.GetString("FRA93", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FRA94() As String
            Get
                Return ResourceManager.GetString("FRA94", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
