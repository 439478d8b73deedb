Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Útil para pesquisar cadeias de caracteres localizadas etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module SPIText
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Retorna a instância de ResourceManager armazenada em cache usada por essa classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("SyncDesktop.SPIText", GetType(SPIText).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Substitui a propriedade CurrentUICulture do thread atual para todas as
        '''  pesquisas de recursos que usam essa classe de recursos fortemente tipados.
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
        
        Friend ReadOnly Property _1000() As String
            Get
                Return ResourceManager.GetString("1000", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1001() As String
            Get
                Return ResourceManager.GetString("1001", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1005() As String
            Get
                Return ResourceManager.GetString("1005", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1006() As String
            Get
                Return ResourceManager.GetString("1006", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1008() As String
            Get
                Return ResourceManager.GetString("1008", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1009() As String
            Get
                Return ResourceManager.GetString("1009", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1035() As String
            Get
                Return ResourceManager.GetString("1035", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1037() As String
            Get
                Return ResourceManager.GetString("1037", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1052() As String
            Get
                Return ResourceManager.GetString("1052", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1057() As String
            Get
                Return ResourceManager.GetString("1057", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1062() As String
            Get
                Return ResourceManager.GetString("1062", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _112() As String
            Get
                Return ResourceManager.GetString("112", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1151() As String
            Get
                Return ResourceManager.GetString("1151", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1163() As String
            Get
                Return ResourceManager.GetString("1163", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1165() As String
            Get
                Return ResourceManager.GetString("1165", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1173() As String
            Get
                Return ResourceManager.GetString("1173", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1174() As String
            Get
                Return ResourceManager.GetString("1174", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1177() As String
            Get
                Return ResourceManager.GetString("1177", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1178() As String
            Get
                Return ResourceManager.GetString("1178", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1194() As String
            Get
                Return ResourceManager.GetString("1194", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _12() As String
            Get
                Return ResourceManager.GetString("12", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1235() As String
            Get
                Return ResourceManager.GetString("1235", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1248() As String
            Get
                Return ResourceManager.GetString("1248", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1254() As String
            Get
                Return ResourceManager.GetString("1254", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1255() As String
            Get
                Return ResourceManager.GetString("1255", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1256() As String
            Get
                Return ResourceManager.GetString("1256", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1284() As String
            Get
                Return ResourceManager.GetString("1284", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1285() As String
            Get
                Return ResourceManager.GetString("1285", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1290() As String
            Get
                Return ResourceManager.GetString("1290", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1319() As String
            Get
                Return ResourceManager.GetString("1319", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1337() As String
            Get
                Return ResourceManager.GetString("1337", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1382() As String
            Get
                Return ResourceManager.GetString("1382", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1416() As String
            Get
                Return ResourceManager.GetString("1416", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1419() As String
            Get
                Return ResourceManager.GetString("1419", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1421() As String
            Get
                Return ResourceManager.GetString("1421", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1433() As String
            Get
                Return ResourceManager.GetString("1433", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1528() As String
            Get
                Return ResourceManager.GetString("1528", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1535() As String
            Get
                Return ResourceManager.GetString("1535", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1545() As String
            Get
                Return ResourceManager.GetString("1545", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1547() As String
            Get
                Return ResourceManager.GetString("1547", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1548() As String
            Get
                Return ResourceManager.GetString("1548", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1549() As String
            Get
                Return ResourceManager.GetString("1549", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1550() As String
            Get
                Return ResourceManager.GetString("1550", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1556() As String
            Get
                Return ResourceManager.GetString("1556", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1558() As String
            Get
                Return ResourceManager.GetString("1558", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1594() As String
            Get
                Return ResourceManager.GetString("1594", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1596() As String
            Get
                Return ResourceManager.GetString("1596", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1597() As String
            Get
                Return ResourceManager.GetString("1597", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1627() As String
            Get
                Return ResourceManager.GetString("1627", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1649() As String
            Get
                Return ResourceManager.GetString("1649", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1651() As String
            Get
                Return ResourceManager.GetString("1651", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1653() As String
            Get
                Return ResourceManager.GetString("1653", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1677() As String
            Get
                Return ResourceManager.GetString("1677", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1683() As String
            Get
                Return ResourceManager.GetString("1683", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1684() As String
            Get
                Return ResourceManager.GetString("1684", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _171() As String
            Get
                Return ResourceManager.GetString("171", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1797() As String
            Get
                Return ResourceManager.GetString("1797", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1851() As String
            Get
                Return ResourceManager.GetString("1851", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _1871() As String
            Get
                Return ResourceManager.GetString("1871", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2079() As String
            Get
                Return ResourceManager.GetString("2079", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2080() As String
            Get
                Return ResourceManager.GetString("2080", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2082() As String
            Get
                Return ResourceManager.GetString("2082", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2084() As String
            Get
                Return ResourceManager.GetString("2084", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2128() As String
            Get
                Return ResourceManager.GetString("2128", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2129() As String
            Get
                Return ResourceManager.GetString("2129", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2130() As String
            Get
                Return ResourceManager.GetString("2130", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2198() As String
            Get
                Return ResourceManager.GetString("2198", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2247() As String
            Get
                Return ResourceManager.GetString("2247", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2249() As String
            Get
                Return ResourceManager.GetString("2249", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2250() As String
            Get
                Return ResourceManager.GetString("2250", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2252() As String
            Get
                Return ResourceManager.GetString("2252", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2315() As String
            Get
                Return ResourceManager.GetString("2315", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2365() As String
            Get
                Return ResourceManager.GetString("2365", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2411() As String
            Get
                Return ResourceManager.GetString("2411", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2429() As String
            Get
                Return ResourceManager.GetString("2429", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2482() As String
            Get
                Return ResourceManager.GetString("2482", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2486() As String
            Get
                Return ResourceManager.GetString("2486", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2514() As String
            Get
                Return ResourceManager.GetString("2514", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2544() As String
            Get
                Return ResourceManager.GetString("2544", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2624() As String
            Get
                Return ResourceManager.GetString("2624", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _267() As String
            Get
                Return ResourceManager.GetString("267", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _271() As String
            Get
                Return ResourceManager.GetString("271", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2710() As String
            Get
                Return ResourceManager.GetString("2710", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2718() As String
            Get
                Return ResourceManager.GetString("2718", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2754() As String
            Get
                Return ResourceManager.GetString("2754", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2810() As String
            Get
                Return ResourceManager.GetString("2810", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2811() As String
            Get
                Return ResourceManager.GetString("2811", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2812() As String
            Get
                Return ResourceManager.GetString("2812", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2813() As String
            Get
                Return ResourceManager.GetString("2813", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2814() As String
            Get
                Return ResourceManager.GetString("2814", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2815() As String
            Get
                Return ResourceManager.GetString("2815", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2816() As String
            Get
                Return ResourceManager.GetString("2816", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2817() As String
            Get
                Return ResourceManager.GetString("2817", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2820() As String
            Get
                Return ResourceManager.GetString("2820", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2821() As String
            Get
                Return ResourceManager.GetString("2821", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2822() As String
            Get
                Return ResourceManager.GetString("2822", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2823() As String
            Get
                Return ResourceManager.GetString("2823", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2824() As String
            Get
                Return ResourceManager.GetString("2824", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2825() As String
            Get
                Return ResourceManager.GetString("2825", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2827() As String
            Get
                Return ResourceManager.GetString("2827", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2828() As String
            Get
                Return ResourceManager.GetString("2828", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2829() As String
            Get
                Return ResourceManager.GetString("2829", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2830() As String
            Get
                Return ResourceManager.GetString("2830", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2831() As String
            Get
                Return ResourceManager.GetString("2831", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2833() As String
            Get
                Return ResourceManager.GetString("2833", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2834() As String
            Get
                Return ResourceManager.GetString("2834", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2835() As String
            Get
                Return ResourceManager.GetString("2835", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2837() As String
            Get
                Return ResourceManager.GetString("2837", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2838() As String
            Get
                Return ResourceManager.GetString("2838", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2839() As String
            Get
                Return ResourceManager.GetString("2839", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2840() As String
            Get
                Return ResourceManager.GetString("2840", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2841() As String
            Get
                Return ResourceManager.GetString("2841", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2845() As String
            Get
                Return ResourceManager.GetString("2845", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2846() As String
            Get
                Return ResourceManager.GetString("2846", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2851() As String
            Get
                Return ResourceManager.GetString("2851", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2852() As String
            Get
                Return ResourceManager.GetString("2852", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2853() As String
            Get
                Return ResourceManager.GetString("2853", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2854() As String
            Get
                Return ResourceManager.GetString("2854", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2855() As String
            Get
                Return ResourceManager.GetString("2855", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2856() As String
            Get
                Return ResourceManager.GetString("2856", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2857() As String
            Get
                Return ResourceManager.GetString("2857", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2858() As String
            Get
                Return ResourceManager.GetString("2858", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2865() As String
            Get
                Return ResourceManager.GetString("2865", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2872() As String
            Get
                Return ResourceManager.GetString("2872", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2935() As String
            Get
                Return ResourceManager.GetString("2935", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2939() As String
            Get
                Return ResourceManager.GetString("2939", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2940() As String
            Get
                Return ResourceManager.GetString("2940", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2949() As String
            Get
                Return ResourceManager.GetString("2949", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2954() As String
            Get
                Return ResourceManager.GetString("2954", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2955() As String
            Get
                Return ResourceManager.GetString("2955", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2956() As String
            Get
                Return ResourceManager.GetString("2956", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2957() As String
            Get
                Return ResourceManager.GetString("2957", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2960() As String
            Get
                Return ResourceManager.GetString("2960", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2962() As String
            Get
                Return ResourceManager.GetString("2962", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2966() As String
            Get
                Return ResourceManager.GetString("2966", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2967() As String
            Get
                Return ResourceManager.GetString("2967", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2968() As String
            Get
                Return ResourceManager.GetString("2968", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2970() As String
            Get
                Return ResourceManager.GetString("2970", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2977() As String
            Get
                Return ResourceManager.GetString("2977", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2978() As String
            Get
                Return ResourceManager.GetString("2978", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2994() As String
            Get
                Return ResourceManager.GetString("2994", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2999() As String
            Get
                Return ResourceManager.GetString("2999", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3001() As String
            Get
                Return ResourceManager.GetString("3001", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3007() As String
            Get
                Return ResourceManager.GetString("3007", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3008() As String
            Get
                Return ResourceManager.GetString("3008", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3012() As String
            Get
                Return ResourceManager.GetString("3012", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3014() As String
            Get
                Return ResourceManager.GetString("3014", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3015() As String
            Get
                Return ResourceManager.GetString("3015", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3016() As String
            Get
                Return ResourceManager.GetString("3016", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3017() As String
            Get
                Return ResourceManager.GetString("3017", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3018() As String
            Get
                Return ResourceManager.GetString("3018", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3020() As String
            Get
                Return ResourceManager.GetString("3020", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3023() As String
            Get
                Return ResourceManager.GetString("3023", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3024() As String
            Get
                Return ResourceManager.GetString("3024", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3025() As String
            Get
                Return ResourceManager.GetString("3025", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3026() As String
            Get
                Return ResourceManager.GetString("3026", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3028() As String
            Get
                Return ResourceManager.GetString("3028", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3029() As String
            Get
                Return ResourceManager.GetString("3029", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3030() As String
            Get
                Return ResourceManager.GetString("3030", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3031() As String
            Get
                Return ResourceManager.GetString("3031", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3032() As String
            Get
                Return ResourceManager.GetString("3032", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3033() As String
            Get
                Return ResourceManager.GetString("3033", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3034() As String
            Get
                Return ResourceManager.GetString("3034", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3035() As String
            Get
                Return ResourceManager.GetString("3035", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3036() As String
            Get
                Return ResourceManager.GetString("3036", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3037() As String
            Get
                Return ResourceManager.GetString("3037", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3038() As String
            Get
                Return ResourceManager.GetString("3038", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3039() As String
            Get
                Return ResourceManager.GetString("3039", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3040() As String
            Get
                Return ResourceManager.GetString("3040", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3041() As String
            Get
                Return ResourceManager.GetString("3041", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3042() As String
            Get
                Return ResourceManager.GetString("3042", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3043() As String
            Get
                Return ResourceManager.GetString("3043", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3044() As String
            Get
                Return ResourceManager.GetString("3044", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3045() As String
            Get
                Return ResourceManager.GetString("3045", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3046() As String
            Get
                Return ResourceManager.GetString("3046", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3052() As String
            Get
                Return ResourceManager.GetString("3052", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3056() As String
            Get
                Return ResourceManager.GetString("3056", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3065() As String
            Get
                Return ResourceManager.GetString("3065", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3077() As String
            Get
                Return ResourceManager.GetString("3077", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3079() As String
            Get
                Return ResourceManager.GetString("3079", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3101() As String
            Get
                Return ResourceManager.GetString("3101", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3102() As String
            Get
                Return ResourceManager.GetString("3102", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3103() As String
            Get
                Return ResourceManager.GetString("3103", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3104() As String
            Get
                Return ResourceManager.GetString("3104", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3105() As String
            Get
                Return ResourceManager.GetString("3105", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3106() As String
            Get
                Return ResourceManager.GetString("3106", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3110() As String
            Get
                Return ResourceManager.GetString("3110", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3120() As String
            Get
                Return ResourceManager.GetString("3120", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3121() As String
            Get
                Return ResourceManager.GetString("3121", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3132() As String
            Get
                Return ResourceManager.GetString("3132", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3135() As String
            Get
                Return ResourceManager.GetString("3135", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3147() As String
            Get
                Return ResourceManager.GetString("3147", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3159() As String
            Get
                Return ResourceManager.GetString("3159", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3160() As String
            Get
                Return ResourceManager.GetString("3160", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3161() As String
            Get
                Return ResourceManager.GetString("3161", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3162() As String
            Get
                Return ResourceManager.GetString("3162", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3164() As String
            Get
                Return ResourceManager.GetString("3164", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3166() As String
            Get
                Return ResourceManager.GetString("3166", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3167() As String
            Get
                Return ResourceManager.GetString("3167", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3169() As String
            Get
                Return ResourceManager.GetString("3169", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3170() As String
            Get
                Return ResourceManager.GetString("3170", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3181() As String
            Get
                Return ResourceManager.GetString("3181", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3183() As String
            Get
                Return ResourceManager.GetString("3183", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3184() As String
            Get
                Return ResourceManager.GetString("3184", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3185() As String
            Get
                Return ResourceManager.GetString("3185", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3195() As String
            Get
                Return ResourceManager.GetString("3195", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3205() As String
            Get
                Return ResourceManager.GetString("3205", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3206() As String
            Get
                Return ResourceManager.GetString("3206", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _353() As String
            Get
                Return ResourceManager.GetString("353", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _354() As String
            Get
                Return ResourceManager.GetString("354", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3672() As String
            Get
                Return ResourceManager.GetString("3672", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3673() As String
            Get
                Return ResourceManager.GetString("3673", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3674() As String
            Get
                Return ResourceManager.GetString("3674", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3675() As String
            Get
                Return ResourceManager.GetString("3675", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3681() As String
            Get
                Return ResourceManager.GetString("3681", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3711() As String
            Get
                Return ResourceManager.GetString("3711", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3712() As String
            Get
                Return ResourceManager.GetString("3712", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3715() As String
            Get
                Return ResourceManager.GetString("3715", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3716() As String
            Get
                Return ResourceManager.GetString("3716", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3729() As String
            Get
                Return ResourceManager.GetString("3729", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3730() As String
            Get
                Return ResourceManager.GetString("3730", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3738() As String
            Get
                Return ResourceManager.GetString("3738", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3759() As String
            Get
                Return ResourceManager.GetString("3759", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3784() As String
            Get
                Return ResourceManager.GetString("3784", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _385() As String
            Get
                Return ResourceManager.GetString("385", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3857() As String
            Get
                Return ResourceManager.GetString("3857", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3858() As String
            Get
                Return ResourceManager.GetString("3858", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3911() As String
            Get
                Return ResourceManager.GetString("3911", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3919() As String
            Get
                Return ResourceManager.GetString("3919", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3973() As String
            Get
                Return ResourceManager.GetString("3973", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3974() As String
            Get
                Return ResourceManager.GetString("3974", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3976() As String
            Get
                Return ResourceManager.GetString("3976", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3980() As String
            Get
                Return ResourceManager.GetString("3980", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4002() As String
            Get
                Return ResourceManager.GetString("4002", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4003() As String
            Get
                Return ResourceManager.GetString("4003", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4004() As String
            Get
                Return ResourceManager.GetString("4004", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4028() As String
            Get
                Return ResourceManager.GetString("4028", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4031() As String
            Get
                Return ResourceManager.GetString("4031", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4032() As String
            Get
                Return ResourceManager.GetString("4032", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4033() As String
            Get
                Return ResourceManager.GetString("4033", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4034() As String
            Get
                Return ResourceManager.GetString("4034", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4035() As String
            Get
                Return ResourceManager.GetString("4035", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4036() As String
            Get
                Return ResourceManager.GetString("4036", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4037() As String
            Get
                Return ResourceManager.GetString("4037", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4038() As String
            Get
                Return ResourceManager.GetString("4038", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4039() As String
            Get
                Return ResourceManager.GetString("4039", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4041() As String
            Get
                Return ResourceManager.GetString("4041", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4043() As String
            Get
                Return ResourceManager.GetString("4043", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4044() As String
            Get
                Return ResourceManager.GetString("4044", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4045() As String
            Get
                Return ResourceManager.GetString("4045", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4047() As String
            Get
                Return ResourceManager.GetString("4047", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4055() As String
            Get
                Return ResourceManager.GetString("4055", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4056() As String
            Get
                Return ResourceManager.GetString("4056", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4060() As String
            Get
                Return ResourceManager.GetString("4060", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4061() As String
            Get
                Return ResourceManager.GetString("4061", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4228() As String
            Get
                Return ResourceManager.GetString("4228", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4229() As String
            Get
                Return ResourceManager.GetString("4229", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4230() As String
            Get
                Return ResourceManager.GetString("4230", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4231() As String
            Get
                Return ResourceManager.GetString("4231", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4232() As String
            Get
                Return ResourceManager.GetString("4232", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4233() As String
            Get
                Return ResourceManager.GetString("4233", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4234() As String
            Get
                Return ResourceManager.GetString("4234", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4235() As String
            Get
                Return ResourceManager.GetString("4235", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4236() As String
            Get
                Return ResourceManager.GetString("4236", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4237() As String
            Get
                Return ResourceManager.GetString("4237", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4238() As String
            Get
                Return ResourceManager.GetString("4238", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4239() As String
            Get
                Return ResourceManager.GetString("4239", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4240() As String
            Get
                Return ResourceManager.GetString("4240", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4241() As String
            Get
                Return ResourceManager.GetString("4241", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4242() As String
            Get
                Return ResourceManager.GetString("4242", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4244() As String
            Get
                Return ResourceManager.GetString("4244", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4245() As String
            Get
                Return ResourceManager.GetString("4245", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4246() As String
            Get
                Return ResourceManager.GetString("4246", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4247() As String
            Get
                Return ResourceManager.GetString("4247", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4248() As String
            Get
                Return ResourceManager.GetString("4248", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4249() As String
            Get
                Return ResourceManager.GetString("4249", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4250() As String
            Get
                Return ResourceManager.GetString("4250", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4251() As String
            Get
                Return ResourceManager.GetString("4251", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4252() As String
            Get
                Return ResourceManager.GetString("4252", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4253() As String
            Get
                Return ResourceManager.GetString("4253", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4255() As String
            Get
                Return ResourceManager.GetString("4255", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4257() As String
            Get
                Return ResourceManager.GetString("4257", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4258() As String
            Get
                Return ResourceManager.GetString("4258", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4260() As String
            Get
                Return ResourceManager.GetString("4260", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4261() As String
            Get
                Return ResourceManager.GetString("4261", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4264() As String
            Get
                Return ResourceManager.GetString("4264", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4265() As String
            Get
                Return ResourceManager.GetString("4265", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4266() As String
            Get
                Return ResourceManager.GetString("4266", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4267() As String
            Get
                Return ResourceManager.GetString("4267", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4270() As String
            Get
                Return ResourceManager.GetString("4270", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4271() As String
            Get
                Return ResourceManager.GetString("4271", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4272() As String
            Get
                Return ResourceManager.GetString("4272", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4445() As String
            Get
                Return ResourceManager.GetString("4445", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4464() As String
            Get
                Return ResourceManager.GetString("4464", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4529() As String
            Get
                Return ResourceManager.GetString("4529", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4531() As String
            Get
                Return ResourceManager.GetString("4531", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4533() As String
            Get
                Return ResourceManager.GetString("4533", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4544() As String
            Get
                Return ResourceManager.GetString("4544", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4564() As String
            Get
                Return ResourceManager.GetString("4564", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4566() As String
            Get
                Return ResourceManager.GetString("4566", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4569() As String
            Get
                Return ResourceManager.GetString("4569", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4570() As String
            Get
                Return ResourceManager.GetString("4570", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4571() As String
            Get
                Return ResourceManager.GetString("4571", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4574() As String
            Get
                Return ResourceManager.GetString("4574", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4577() As String
            Get
                Return ResourceManager.GetString("4577", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4578() As String
            Get
                Return ResourceManager.GetString("4578", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4580() As String
            Get
                Return ResourceManager.GetString("4580", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4582() As String
            Get
                Return ResourceManager.GetString("4582", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4583() As String
            Get
                Return ResourceManager.GetString("4583", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4584() As String
            Get
                Return ResourceManager.GetString("4584", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4585() As String
            Get
                Return ResourceManager.GetString("4585", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4586() As String
            Get
                Return ResourceManager.GetString("4586", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4587() As String
            Get
                Return ResourceManager.GetString("4587", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4588() As String
            Get
                Return ResourceManager.GetString("4588", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4589() As String
            Get
                Return ResourceManager.GetString("4589", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4590() As String
            Get
                Return ResourceManager.GetString("4590", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4591() As String
            Get
                Return ResourceManager.GetString("4591", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4592() As String
            Get
                Return ResourceManager.GetString("4592", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4593() As String
            Get
                Return ResourceManager.GetString("4593", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4615() As String
            Get
                Return ResourceManager.GetString("4615", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4618() As String
            Get
                Return ResourceManager.GetString("4618", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4622() As String
            Get
                Return ResourceManager.GetString("4622", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4638() As String
            Get
                Return ResourceManager.GetString("4638", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4639() As String
            Get
                Return ResourceManager.GetString("4639", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4640() As String
            Get
                Return ResourceManager.GetString("4640", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4641() As String
            Get
                Return ResourceManager.GetString("4641", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4642() As String
            Get
                Return ResourceManager.GetString("4642", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4643() As String
            Get
                Return ResourceManager.GetString("4643", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4644() As String
            Get
                Return ResourceManager.GetString("4644", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4645() As String
            Get
                Return ResourceManager.GetString("4645", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4646() As String
            Get
                Return ResourceManager.GetString("4646", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4647() As String
            Get
                Return ResourceManager.GetString("4647", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4648() As String
            Get
                Return ResourceManager.GetString("4648", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4649() As String
            Get
                Return ResourceManager.GetString("4649", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4650() As String
            Get
                Return ResourceManager.GetString("4650", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4651() As String
            Get
                Return ResourceManager.GetString("4651", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4652() As String
            Get
                Return ResourceManager.GetString("4652", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4653() As String
            Get
                Return ResourceManager.GetString("4653", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4654() As String
            Get
                Return ResourceManager.GetString("4654", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4655() As String
            Get
                Return ResourceManager.GetString("4655", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4656() As String
            Get
                Return ResourceManager.GetString("4656", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4657() As String
            Get
                Return ResourceManager.GetString("4657", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4658() As String
            Get
                Return ResourceManager.GetString("4658", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4659() As String
            Get
                Return ResourceManager.GetString("4659", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4660() As String
            Get
                Return ResourceManager.GetString("4660", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4661() As String
            Get
                Return ResourceManager.GetString("4661", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4662() As String
            Get
                Return ResourceManager.GetString("4662", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4663() As String
            Get
                Return ResourceManager.GetString("4663", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4664() As String
            Get
                Return ResourceManager.GetString("4664", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4665() As String
            Get
                Return ResourceManager.GetString("4665", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4666() As String
            Get
                Return ResourceManager.GetString("4666", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4667() As String
            Get
                Return ResourceManager.GetString("4667", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4670() As String
            Get
                Return ResourceManager.GetString("4670", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4672() As String
            Get
                Return ResourceManager.GetString("4672", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4678() As String
            Get
                Return ResourceManager.GetString("4678", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4679() As String
            Get
                Return ResourceManager.GetString("4679", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4681() As String
            Get
                Return ResourceManager.GetString("4681", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4682() As String
            Get
                Return ResourceManager.GetString("4682", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4684() As String
            Get
                Return ResourceManager.GetString("4684", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4691() As String
            Get
                Return ResourceManager.GetString("4691", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4692() As String
            Get
                Return ResourceManager.GetString("4692", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4715() As String
            Get
                Return ResourceManager.GetString("4715", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4716() As String
            Get
                Return ResourceManager.GetString("4716", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4865() As String
            Get
                Return ResourceManager.GetString("4865", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4924() As String
            Get
                Return ResourceManager.GetString("4924", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5054() As String
            Get
                Return ResourceManager.GetString("5054", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5055() As String
            Get
                Return ResourceManager.GetString("5055", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5056() As String
            Get
                Return ResourceManager.GetString("5056", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5057() As String
            Get
                Return ResourceManager.GetString("5057", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5060() As String
            Get
                Return ResourceManager.GetString("5060", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5065() As String
            Get
                Return ResourceManager.GetString("5065", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5066() As String
            Get
                Return ResourceManager.GetString("5066", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5067() As String
            Get
                Return ResourceManager.GetString("5067", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5068() As String
            Get
                Return ResourceManager.GetString("5068", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5069() As String
            Get
                Return ResourceManager.GetString("5069", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5070() As String
            Get
                Return ResourceManager.GetString("5070", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5084() As String
            Get
                Return ResourceManager.GetString("5084", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5085() As String
            Get
                Return ResourceManager.GetString("5085", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5086() As String
            Get
                Return ResourceManager.GetString("5086", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5087() As String
            Get
                Return ResourceManager.GetString("5087", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5088() As String
            Get
                Return ResourceManager.GetString("5088", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5094() As String
            Get
                Return ResourceManager.GetString("5094", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5095() As String
            Get
                Return ResourceManager.GetString("5095", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5096() As String
            Get
                Return ResourceManager.GetString("5096", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5097() As String
            Get
                Return ResourceManager.GetString("5097", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5101() As String
            Get
                Return ResourceManager.GetString("5101", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5102() As String
            Get
                Return ResourceManager.GetString("5102", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5103() As String
            Get
                Return ResourceManager.GetString("5103", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5104() As String
            Get
                Return ResourceManager.GetString("5104", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5105() As String
            Get
                Return ResourceManager.GetString("5105", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5106() As String
            Get
                Return ResourceManager.GetString("5106", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5107() As String
            Get
                Return ResourceManager.GetString("5107", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5110() As String
            Get
                Return ResourceManager.GetString("5110", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5111() As String
            Get
                Return ResourceManager.GetString("5111", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5112() As String
            Get
                Return ResourceManager.GetString("5112", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5116() As String
            Get
                Return ResourceManager.GetString("5116", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5117() As String
            Get
                Return ResourceManager.GetString("5117", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5118() As String
            Get
                Return ResourceManager.GetString("5118", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5119() As String
            Get
                Return ResourceManager.GetString("5119", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5120() As String
            Get
                Return ResourceManager.GetString("5120", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5121() As String
            Get
                Return ResourceManager.GetString("5121", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5122() As String
            Get
                Return ResourceManager.GetString("5122", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5123() As String
            Get
                Return ResourceManager.GetString("5123", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5124() As String
            Get
                Return ResourceManager.GetString("5124", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5125() As String
            Get
                Return ResourceManager.GetString("5125", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5126() As String
            Get
                Return ResourceManager.GetString("5126", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5127() As String
            Get
                Return ResourceManager.GetString("5127", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5128() As String
            Get
                Return ResourceManager.GetString("5128", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5129() As String
            Get
                Return ResourceManager.GetString("5129", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5130() As String
            Get
                Return ResourceManager.GetString("5130", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5131() As String
            Get
                Return ResourceManager.GetString("5131", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5132() As String
            Get
                Return ResourceManager.GetString("5132", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5133() As String
            Get
                Return ResourceManager.GetString("5133", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5134() As String
            Get
                Return ResourceManager.GetString("5134", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5135() As String
            Get
                Return ResourceManager.GetString("5135", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5136() As String
            Get
                Return ResourceManager.GetString("5136", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5137() As String
            Get
                Return ResourceManager.GetString("5137", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5138() As String
            Get
                Return ResourceManager.GetString("5138", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5140() As String
            Get
                Return ResourceManager.GetString("5140", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5141() As String
            Get
                Return ResourceManager.GetString("5141", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5142() As String
            Get
                Return ResourceManager.GetString("5142", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5143() As String
            Get
                Return ResourceManager.GetString("5143", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5144() As String
            Get
                Return ResourceManager.GetString("5144", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5145() As String
            Get
                Return ResourceManager.GetString("5145", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5146() As String
            Get
                Return ResourceManager.GetString("5146", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5147() As String
            Get
                Return ResourceManager.GetString("5147", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5148() As String
            Get
                Return ResourceManager.GetString("5148", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5149() As String
            Get
                Return ResourceManager.GetString("5149", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5150() As String
            Get
                Return ResourceManager.GetString("5150", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5151() As String
            Get
                Return ResourceManager.GetString("5151", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5152() As String
            Get
                Return ResourceManager.GetString("5152", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5153() As String
            Get
                Return ResourceManager.GetString("5153", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5154() As String
            Get
                Return ResourceManager.GetString("5154", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5155() As String
            Get
                Return ResourceManager.GetString("5155", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5156() As String
            Get
                Return ResourceManager.GetString("5156", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5157() As String
            Get
                Return ResourceManager.GetString("5157", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5158() As String
            Get
                Return ResourceManager.GetString("5158", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5159() As String
            Get
                Return ResourceManager.GetString("5159", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5160() As String
            Get
                Return ResourceManager.GetString("5160", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5161() As String
            Get
                Return ResourceManager.GetString("5161", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5162() As String
            Get
                Return ResourceManager.GetString("5162", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5163() As String
            Get
                Return ResourceManager.GetString("5163", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5164() As String
            Get
                Return ResourceManager.GetString("5164", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5166() As String
            Get
                Return ResourceManager.GetString("5166", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5167() As String
            Get
                Return ResourceManager.GetString("5167", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5168() As String
            Get
                Return ResourceManager.GetString("5168", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5169() As String
            Get
                Return ResourceManager.GetString("5169", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5171() As String
            Get
                Return ResourceManager.GetString("5171", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5172() As String
            Get
                Return ResourceManager.GetString("5172", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5173() As String
            Get
                Return ResourceManager.GetString("5173", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5174() As String
            Get
                Return ResourceManager.GetString("5174", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5175() As String
            Get
                Return ResourceManager.GetString("5175", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5176() As String
            Get
                Return ResourceManager.GetString("5176", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5177() As String
            Get
                Return ResourceManager.GetString("5177", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5178() As String
            Get
                Return ResourceManager.GetString("5178", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5179() As String
            Get
                Return ResourceManager.GetString("5179", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5181() As String
            Get
                Return ResourceManager.GetString("5181", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5182() As String
            Get
                Return ResourceManager.GetString("5182", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5183() As String
            Get
                Return ResourceManager.GetString("5183", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5184() As String
            Get
                Return ResourceManager.GetString("5184", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5185() As String
            Get
                Return ResourceManager.GetString("5185", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5186() As String
            Get
                Return ResourceManager.GetString("5186", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5189() As String
            Get
                Return ResourceManager.GetString("5189", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5191() As String
            Get
                Return ResourceManager.GetString("5191", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5192() As String
            Get
                Return ResourceManager.GetString("5192", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5193() As String
            Get
                Return ResourceManager.GetString("5193", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5194() As String
            Get
                Return ResourceManager.GetString("5194", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5195() As String
            Get
                Return ResourceManager.GetString("5195", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5196() As String
            Get
                Return ResourceManager.GetString("5196", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5197() As String
            Get
                Return ResourceManager.GetString("5197", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5198() As String
            Get
                Return ResourceManager.GetString("5198", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5199() As String
            Get
                Return ResourceManager.GetString("5199", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5203() As String
            Get
                Return ResourceManager.GetString("5203", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5204() As String
            Get
                Return ResourceManager.GetString("5204", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5205() As String
            Get
                Return ResourceManager.GetString("5205", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5206() As String
            Get
                Return ResourceManager.GetString("5206", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5208() As String
            Get
                Return ResourceManager.GetString("5208", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5209() As String
            Get
                Return ResourceManager.GetString("5209", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5210() As String
            Get
                Return ResourceManager.GetString("5210", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5211() As String
            Get
                Return ResourceManager.GetString("5211", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5212() As String
            Get
                Return ResourceManager.GetString("5212", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5213() As String
            Get
                Return ResourceManager.GetString("5213", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5214() As String
            Get
                Return ResourceManager.GetString("5214", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5215() As String
            Get
                Return ResourceManager.GetString("5215", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5216() As String
            Get
                Return ResourceManager.GetString("5216", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5217() As String
            Get
                Return ResourceManager.GetString("5217", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5218() As String
            Get
                Return ResourceManager.GetString("5218", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5219() As String
            Get
                Return ResourceManager.GetString("5219", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5220() As String
            Get
                Return ResourceManager.GetString("5220", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5221() As String
            Get
                Return ResourceManager.GetString("5221", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5222() As String
            Get
                Return ResourceManager.GetString("5222", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5223() As String
            Get
                Return ResourceManager.GetString("5223", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5224() As String
            Get
                Return ResourceManager.GetString("5224", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5225() As String
            Get
                Return ResourceManager.GetString("5225", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5227() As String
            Get
                Return ResourceManager.GetString("5227", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5228() As String
            Get
                Return ResourceManager.GetString("5228", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5230() As String
            Get
                Return ResourceManager.GetString("5230", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5232() As String
            Get
                Return ResourceManager.GetString("5232", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5234() As String
            Get
                Return ResourceManager.GetString("5234", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5244() As String
            Get
                Return ResourceManager.GetString("5244", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5245() As String
            Get
                Return ResourceManager.GetString("5245", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5246() As String
            Get
                Return ResourceManager.GetString("5246", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5251() As String
            Get
                Return ResourceManager.GetString("5251", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5252() As String
            Get
                Return ResourceManager.GetString("5252", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5258() As String
            Get
                Return ResourceManager.GetString("5258", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5259() As String
            Get
                Return ResourceManager.GetString("5259", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5260() As String
            Get
                Return ResourceManager.GetString("5260", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5261() As String
            Get
                Return ResourceManager.GetString("5261", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5266() As String
            Get
                Return ResourceManager.GetString("5266", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5267() As String
            Get
                Return ResourceManager.GetString("5267", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5268() As String
            Get
                Return ResourceManager.GetString("5268", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5269() As String
            Get
                Return ResourceManager.GetString("5269", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5270() As String
            Get
                Return ResourceManager.GetString("5270", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5276() As String
            Get
                Return ResourceManager.GetString("5276", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5277() As String
            Get
                Return ResourceManager.GetString("5277", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5279() As String
            Get
                Return ResourceManager.GetString("5279", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5281() As String
            Get
                Return ResourceManager.GetString("5281", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5282() As String
            Get
                Return ResourceManager.GetString("5282", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5283() As String
            Get
                Return ResourceManager.GetString("5283", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5285() As String
            Get
                Return ResourceManager.GetString("5285", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5308() As String
            Get
                Return ResourceManager.GetString("5308", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5324() As String
            Get
                Return ResourceManager.GetString("5324", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5325() As String
            Get
                Return ResourceManager.GetString("5325", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5326() As String
            Get
                Return ResourceManager.GetString("5326", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5327() As String
            Get
                Return ResourceManager.GetString("5327", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5328() As String
            Get
                Return ResourceManager.GetString("5328", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5332() As String
            Get
                Return ResourceManager.GetString("5332", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5333() As String
            Get
                Return ResourceManager.GetString("5333", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5334() As String
            Get
                Return ResourceManager.GetString("5334", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5336() As String
            Get
                Return ResourceManager.GetString("5336", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5340() As String
            Get
                Return ResourceManager.GetString("5340", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5341() As String
            Get
                Return ResourceManager.GetString("5341", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5343() As String
            Get
                Return ResourceManager.GetString("5343", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5344() As String
            Get
                Return ResourceManager.GetString("5344", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5345() As String
            Get
                Return ResourceManager.GetString("5345", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5346() As String
            Get
                Return ResourceManager.GetString("5346", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5364() As String
            Get
                Return ResourceManager.GetString("5364", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _54() As String
            Get
                Return ResourceManager.GetString("54", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5400() As String
            Get
                Return ResourceManager.GetString("5400", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5402() As String
            Get
                Return ResourceManager.GetString("5402", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5403() As String
            Get
                Return ResourceManager.GetString("5403", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5404() As String
            Get
                Return ResourceManager.GetString("5404", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5405() As String
            Get
                Return ResourceManager.GetString("5405", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5406() As String
            Get
                Return ResourceManager.GetString("5406", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _55() As String
            Get
                Return ResourceManager.GetString("55", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5679() As String
            Get
                Return ResourceManager.GetString("5679", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5687() As String
            Get
                Return ResourceManager.GetString("5687", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5688() As String
            Get
                Return ResourceManager.GetString("5688", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5888() As String
            Get
                Return ResourceManager.GetString("5888", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5889() As String
            Get
                Return ResourceManager.GetString("5889", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5890() As String
            Get
                Return ResourceManager.GetString("5890", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5891() As String
            Get
                Return ResourceManager.GetString("5891", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5892() As String
            Get
                Return ResourceManager.GetString("5892", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5893() As String
            Get
                Return ResourceManager.GetString("5893", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5894() As String
            Get
                Return ResourceManager.GetString("5894", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5895() As String
            Get
                Return ResourceManager.GetString("5895", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5896() As String
            Get
                Return ResourceManager.GetString("5896", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5897() As String
            Get
                Return ResourceManager.GetString("5897", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5907() As String
            Get
                Return ResourceManager.GetString("5907", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5908() As String
            Get
                Return ResourceManager.GetString("5908", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5909() As String
            Get
                Return ResourceManager.GetString("5909", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5910() As String
            Get
                Return ResourceManager.GetString("5910", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5911() As String
            Get
                Return ResourceManager.GetString("5911", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5914() As String
            Get
                Return ResourceManager.GetString("5914", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5916() As String
            Get
                Return ResourceManager.GetString("5916", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5917() As String
            Get
                Return ResourceManager.GetString("5917", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5919() As String
            Get
                Return ResourceManager.GetString("5919", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5922() As String
            Get
                Return ResourceManager.GetString("5922", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5923() As String
            Get
                Return ResourceManager.GetString("5923", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5924() As String
            Get
                Return ResourceManager.GetString("5924", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5925() As String
            Get
                Return ResourceManager.GetString("5925", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5926() As String
            Get
                Return ResourceManager.GetString("5926", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5928() As String
            Get
                Return ResourceManager.GetString("5928", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5929() As String
            Get
                Return ResourceManager.GetString("5929", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5930() As String
            Get
                Return ResourceManager.GetString("5930", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5931() As String
            Get
                Return ResourceManager.GetString("5931", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5932() As String
            Get
                Return ResourceManager.GetString("5932", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5933() As String
            Get
                Return ResourceManager.GetString("5933", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5934() As String
            Get
                Return ResourceManager.GetString("5934", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5936() As String
            Get
                Return ResourceManager.GetString("5936", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5937() As String
            Get
                Return ResourceManager.GetString("5937", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5938() As String
            Get
                Return ResourceManager.GetString("5938", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5939() As String
            Get
                Return ResourceManager.GetString("5939", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5940() As String
            Get
                Return ResourceManager.GetString("5940", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5941() As String
            Get
                Return ResourceManager.GetString("5941", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5942() As String
            Get
                Return ResourceManager.GetString("5942", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5943() As String
            Get
                Return ResourceManager.GetString("5943", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5944() As String
            Get
                Return ResourceManager.GetString("5944", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5945() As String
            Get
                Return ResourceManager.GetString("5945", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5946() As String
            Get
                Return ResourceManager.GetString("5946", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5947() As String
            Get
                Return ResourceManager.GetString("5947", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5948() As String
            Get
                Return ResourceManager.GetString("5948", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5949() As String
            Get
                Return ResourceManager.GetString("5949", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5950() As String
            Get
                Return ResourceManager.GetString("5950", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5951() As String
            Get
                Return ResourceManager.GetString("5951", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5952() As String
            Get
                Return ResourceManager.GetString("5952", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5953() As String
            Get
                Return ResourceManager.GetString("5953", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5954() As String
            Get
                Return ResourceManager.GetString("5954", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5955() As String
            Get
                Return ResourceManager.GetString("5955", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5956() As String
            Get
                Return ResourceManager.GetString("5956", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5957() As String
            Get
                Return ResourceManager.GetString("5957", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5958() As String
            Get
                Return ResourceManager.GetString("5958", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5959() As String
            Get
                Return ResourceManager.GetString("5959", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5960() As String
            Get
                Return ResourceManager.GetString("5960", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5961() As String
            Get
                Return ResourceManager.GetString("5961", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5962() As String
            Get
                Return ResourceManager.GetString("5962", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5965() As String
            Get
                Return ResourceManager.GetString("5965", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5966() As String
            Get
                Return ResourceManager.GetString("5966", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5967() As String
            Get
                Return ResourceManager.GetString("5967", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5968() As String
            Get
                Return ResourceManager.GetString("5968", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5969() As String
            Get
                Return ResourceManager.GetString("5969", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5970() As String
            Get
                Return ResourceManager.GetString("5970", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5971() As String
            Get
                Return ResourceManager.GetString("5971", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5972() As String
            Get
                Return ResourceManager.GetString("5972", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5975() As String
            Get
                Return ResourceManager.GetString("5975", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5979() As String
            Get
                Return ResourceManager.GetString("5979", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5982() As String
            Get
                Return ResourceManager.GetString("5982", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5983() As String
            Get
                Return ResourceManager.GetString("5983", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5984() As String
            Get
                Return ResourceManager.GetString("5984", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5985() As String
            Get
                Return ResourceManager.GetString("5985", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5986() As String
            Get
                Return ResourceManager.GetString("5986", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5987() As String
            Get
                Return ResourceManager.GetString("5987", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5988() As String
            Get
                Return ResourceManager.GetString("5988", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5989() As String
            Get
                Return ResourceManager.GetString("5989", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5990() As String
            Get
                Return ResourceManager.GetString("5990", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5991() As String
            Get
                Return ResourceManager.GetString("5991", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5992() As String
            Get
                Return ResourceManager.GetString("5992", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5993() As String
            Get
                Return ResourceManager.GetString("5993", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5994() As String
            Get
                Return ResourceManager.GetString("5994", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5995() As String
            Get
                Return ResourceManager.GetString("5995", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5996() As String
            Get
                Return ResourceManager.GetString("5996", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5997() As String
            Get
                Return ResourceManager.GetString("5997", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5998() As String
            Get
                Return ResourceManager.GetString("5998", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _5999() As String
            Get
                Return ResourceManager.GetString("5999", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6000() As String
            Get
                Return ResourceManager.GetString("6000", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6001() As String
            Get
                Return ResourceManager.GetString("6001", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6002() As String
            Get
                Return ResourceManager.GetString("6002", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6003() As String
            Get
                Return ResourceManager.GetString("6003", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6006() As String
            Get
                Return ResourceManager.GetString("6006", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6007() As String
            Get
                Return ResourceManager.GetString("6007", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6008() As String
            Get
                Return ResourceManager.GetString("6008", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6009() As String
            Get
                Return ResourceManager.GetString("6009", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6010() As String
            Get
                Return ResourceManager.GetString("6010", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6011() As String
            Get
                Return ResourceManager.GetString("6011", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6012() As String
            Get
                Return ResourceManager.GetString("6012", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6014() As String
            Get
                Return ResourceManager.GetString("6014", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6015() As String
            Get
                Return ResourceManager.GetString("6015", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6016() As String
            Get
                Return ResourceManager.GetString("6016", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6017() As String
            Get
                Return ResourceManager.GetString("6017", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6018() As String
            Get
                Return ResourceManager.GetString("6018", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6019() As String
            Get
                Return ResourceManager.GetString("6019", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6020() As String
            Get
                Return ResourceManager.GetString("6020", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6021() As String
            Get
                Return ResourceManager.GetString("6021", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6022() As String
            Get
                Return ResourceManager.GetString("6022", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6023() As String
            Get
                Return ResourceManager.GetString("6023", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6024() As String
            Get
                Return ResourceManager.GetString("6024", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6025() As String
            Get
                Return ResourceManager.GetString("6025", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6026() As String
            Get
                Return ResourceManager.GetString("6026", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6027() As String
            Get
                Return ResourceManager.GetString("6027", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6028() As String
            Get
                Return ResourceManager.GetString("6028", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6029() As String
            Get
                Return ResourceManager.GetString("6029", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6030() As String
            Get
                Return ResourceManager.GetString("6030", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6031() As String
            Get
                Return ResourceManager.GetString("6031", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6032() As String
            Get
                Return ResourceManager.GetString("6032", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6033() As String
            Get
                Return ResourceManager.GetString("6033", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6034() As String
            Get
                Return ResourceManager.GetString("6034", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6035() As String
            Get
                Return ResourceManager.GetString("6035", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6037() As String
            Get
                Return ResourceManager.GetString("6037", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6038() As String
            Get
                Return ResourceManager.GetString("6038", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6039() As String
            Get
                Return ResourceManager.GetString("6039", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6040() As String
            Get
                Return ResourceManager.GetString("6040", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6041() As String
            Get
                Return ResourceManager.GetString("6041", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6042() As String
            Get
                Return ResourceManager.GetString("6042", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6043() As String
            Get
                Return ResourceManager.GetString("6043", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6044() As String
            Get
                Return ResourceManager.GetString("6044", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6045() As String
            Get
                Return ResourceManager.GetString("6045", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6046() As String
            Get
                Return ResourceManager.GetString("6046", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6047() As String
            Get
                Return ResourceManager.GetString("6047", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6048() As String
            Get
                Return ResourceManager.GetString("6048", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6049() As String
            Get
                Return ResourceManager.GetString("6049", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6050() As String
            Get
                Return ResourceManager.GetString("6050", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6051() As String
            Get
                Return ResourceManager.GetString("6051", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6052() As String
            Get
                Return ResourceManager.GetString("6052", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6053() As String
            Get
                Return ResourceManager.GetString("6053", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6054() As String
            Get
                Return ResourceManager.GetString("6054", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6055() As String
            Get
                Return ResourceManager.GetString("6055", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6056() As String
            Get
                Return ResourceManager.GetString("6056", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6057() As String
            Get
                Return ResourceManager.GetString("6057", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6058() As String
            Get
                Return ResourceManager.GetString("6058", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6059() As String
            Get
                Return ResourceManager.GetString("6059", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6060() As String
            Get
                Return ResourceManager.GetString("6060", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6061() As String
            Get
                Return ResourceManager.GetString("6061", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6062() As String
            Get
                Return ResourceManager.GetString("6062", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6063() As String
            Get
                Return ResourceManager.GetString("6063", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6064() As String
            Get
                Return ResourceManager.GetString("6064", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6065() As String
            Get
                Return ResourceManager.GetString("6065", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6066() As String
            Get
                Return ResourceManager.GetString("6066", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6067() As String
            Get
                Return ResourceManager.GetString("6067", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6068() As String
            Get
                Return ResourceManager.GetString("6068", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6069() As String
            Get
                Return ResourceManager.GetString("6069", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6070() As String
            Get
                Return ResourceManager.GetString("6070", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6071() As String
            Get
                Return ResourceManager.GetString("6071", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6072() As String
            Get
                Return ResourceManager.GetString("6072", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6073() As String
            Get
                Return ResourceManager.GetString("6073", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6074() As String
            Get
                Return ResourceManager.GetString("6074", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6075() As String
            Get
                Return ResourceManager.GetString("6075", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6076() As String
            Get
                Return ResourceManager.GetString("6076", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6077() As String
            Get
                Return ResourceManager.GetString("6077", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6078() As String
            Get
                Return ResourceManager.GetString("6078", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6079() As String
            Get
                Return ResourceManager.GetString("6079", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6080() As String
            Get
                Return ResourceManager.GetString("6080", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6081() As String
            Get
                Return ResourceManager.GetString("6081", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6082() As String
            Get
                Return ResourceManager.GetString("6082", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6083() As String
            Get
                Return ResourceManager.GetString("6083", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6084() As String
            Get
                Return ResourceManager.GetString("6084", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6085() As String
            Get
                Return ResourceManager.GetString("6085", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6086() As String
            Get
                Return ResourceManager.GetString("6086", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6087() As String
            Get
                Return ResourceManager.GetString("6087", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6088() As String
            Get
                Return ResourceManager.GetString("6088", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6089() As String
            Get
                Return ResourceManager.GetString("6089", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6090() As String
            Get
                Return ResourceManager.GetString("6090", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6091() As String
            Get
                Return ResourceManager.GetString("6091", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6093() As String
            Get
                Return ResourceManager.GetString("6093", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6094() As String
            Get
                Return ResourceManager.GetString("6094", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6095() As String
            Get
                Return ResourceManager.GetString("6095", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6096() As String
            Get
                Return ResourceManager.GetString("6096", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6097() As String
            Get
                Return ResourceManager.GetString("6097", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6098() As String
            Get
                Return ResourceManager.GetString("6098", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6099() As String
            Get
                Return ResourceManager.GetString("6099", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6100() As String
            Get
                Return ResourceManager.GetString("6100", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6101() As String
            Get
                Return ResourceManager.GetString("6101", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6102() As String
            Get
                Return ResourceManager.GetString("6102", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6103() As String
            Get
                Return ResourceManager.GetString("6103", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6104() As String
            Get
                Return ResourceManager.GetString("6104", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6105() As String
            Get
                Return ResourceManager.GetString("6105", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6106() As String
            Get
                Return ResourceManager.GetString("6106", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6107() As String
            Get
                Return ResourceManager.GetString("6107", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6109() As String
            Get
                Return ResourceManager.GetString("6109", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6110() As String
            Get
                Return ResourceManager.GetString("6110", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6115() As String
            Get
                Return ResourceManager.GetString("6115", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6116() As String
            Get
                Return ResourceManager.GetString("6116", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6123() As String
            Get
                Return ResourceManager.GetString("6123", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6129() As String
            Get
                Return ResourceManager.GetString("6129", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6260() As String
            Get
                Return ResourceManager.GetString("6260", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6262() As String
            Get
                Return ResourceManager.GetString("6262", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6263() As String
            Get
                Return ResourceManager.GetString("6263", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6264() As String
            Get
                Return ResourceManager.GetString("6264", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6265() As String
            Get
                Return ResourceManager.GetString("6265", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6266() As String
            Get
                Return ResourceManager.GetString("6266", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6267() As String
            Get
                Return ResourceManager.GetString("6267", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6273() As String
            Get
                Return ResourceManager.GetString("6273", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6274() As String
            Get
                Return ResourceManager.GetString("6274", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6275() As String
            Get
                Return ResourceManager.GetString("6275", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6276() As String
            Get
                Return ResourceManager.GetString("6276", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6316() As String
            Get
                Return ResourceManager.GetString("6316", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6317() As String
            Get
                Return ResourceManager.GetString("6317", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6318() As String
            Get
                Return ResourceManager.GetString("6318", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6319() As String
            Get
                Return ResourceManager.GetString("6319", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6320() As String
            Get
                Return ResourceManager.GetString("6320", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6321() As String
            Get
                Return ResourceManager.GetString("6321", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6322() As String
            Get
                Return ResourceManager.GetString("6322", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6323() As String
            Get
                Return ResourceManager.GetString("6323", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6324() As String
            Get
                Return ResourceManager.GetString("6324", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6330() As String
            Get
                Return ResourceManager.GetString("6330", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6331() As String
            Get
                Return ResourceManager.GetString("6331", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6332() As String
            Get
                Return ResourceManager.GetString("6332", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6333() As String
            Get
                Return ResourceManager.GetString("6333", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6334() As String
            Get
                Return ResourceManager.GetString("6334", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6335() As String
            Get
                Return ResourceManager.GetString("6335", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6336() As String
            Get
                Return ResourceManager.GetString("6336", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6337() As String
            Get
                Return ResourceManager.GetString("6337", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6338() As String
            Get
                Return ResourceManager.GetString("6338", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6339() As String
            Get
                Return ResourceManager.GetString("6339", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6340() As String
            Get
                Return ResourceManager.GetString("6340", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6341() As String
            Get
                Return ResourceManager.GetString("6341", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6342() As String
            Get
                Return ResourceManager.GetString("6342", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6343() As String
            Get
                Return ResourceManager.GetString("6343", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6344() As String
            Get
                Return ResourceManager.GetString("6344", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6345() As String
            Get
                Return ResourceManager.GetString("6345", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6346() As String
            Get
                Return ResourceManager.GetString("6346", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6347() As String
            Get
                Return ResourceManager.GetString("6347", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6348() As String
            Get
                Return ResourceManager.GetString("6348", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6349() As String
            Get
                Return ResourceManager.GetString("6349", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6350() As String
            Get
                Return ResourceManager.GetString("6350", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6351() As String
            Get
                Return ResourceManager.GetString("6351", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6352() As String
            Get
                Return ResourceManager.GetString("6352", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6353() As String
            Get
                Return ResourceManager.GetString("6353", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6354() As String
            Get
                Return ResourceManager.GetString("6354", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6355() As String
            Get
                Return ResourceManager.GetString("6355", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6356() As String
            Get
                Return ResourceManager.GetString("6356", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6357() As String
            Get
                Return ResourceManager.GetString("6357", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6358() As String
            Get
                Return ResourceManager.GetString("6358", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6359() As String
            Get
                Return ResourceManager.GetString("6359", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6360() As String
            Get
                Return ResourceManager.GetString("6360", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6361() As String
            Get
                Return ResourceManager.GetString("6361", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6362() As String
            Get
                Return ResourceManager.GetString("6362", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6363() As String
            Get
                Return ResourceManager.GetString("6363", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6364() As String
            Get
                Return ResourceManager.GetString("6364", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6365() As String
            Get
                Return ResourceManager.GetString("6365", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6366() As String
            Get
                Return ResourceManager.GetString("6366", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6367() As String
            Get
                Return ResourceManager.GetString("6367", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6368() As String
            Get
                Return ResourceManager.GetString("6368", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6369() As String
            Get
                Return ResourceManager.GetString("6369", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6370() As String
            Get
                Return ResourceManager.GetString("6370", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6373() As String
            Get
                Return ResourceManager.GetString("6373", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6374() As String
            Get
                Return ResourceManager.GetString("6374", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6375() As String
            Get
                Return ResourceManager.GetString("6375", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6376() As String
            Get
                Return ResourceManager.GetString("6376", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6377() As String
            Get
                Return ResourceManager.GetString("6377", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6378() As String
            Get
                Return ResourceManager.GetString("6378", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6379() As String
            Get
                Return ResourceManager.GetString("6379", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6380() As String
            Get
                Return ResourceManager.GetString("6380", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6381() As String
            Get
                Return ResourceManager.GetString("6381", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6382() As String
            Get
                Return ResourceManager.GetString("6382", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6383() As String
            Get
                Return ResourceManager.GetString("6383", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6384() As String
            Get
                Return ResourceManager.GetString("6384", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6385() As String
            Get
                Return ResourceManager.GetString("6385", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6386() As String
            Get
                Return ResourceManager.GetString("6386", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6387() As String
            Get
                Return ResourceManager.GetString("6387", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6388() As String
            Get
                Return ResourceManager.GetString("6388", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6389() As String
            Get
                Return ResourceManager.GetString("6389", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6390() As String
            Get
                Return ResourceManager.GetString("6390", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6391() As String
            Get
                Return ResourceManager.GetString("6391", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6392() As String
            Get
                Return ResourceManager.GetString("6392", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6393() As String
            Get
                Return ResourceManager.GetString("6393", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6394() As String
            Get
                Return ResourceManager.GetString("6394", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6399() As String
            Get
                Return ResourceManager.GetString("6399", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6400() As String
            Get
                Return ResourceManager.GetString("6400", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6401() As String
            Get
                Return ResourceManager.GetString("6401", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6402() As String
            Get
                Return ResourceManager.GetString("6402", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6403() As String
            Get
                Return ResourceManager.GetString("6403", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6404() As String
            Get
                Return ResourceManager.GetString("6404", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6405() As String
            Get
                Return ResourceManager.GetString("6405", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6406() As String
            Get
                Return ResourceManager.GetString("6406", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6407() As String
            Get
                Return ResourceManager.GetString("6407", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6408() As String
            Get
                Return ResourceManager.GetString("6408", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6409() As String
            Get
                Return ResourceManager.GetString("6409", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6410() As String
            Get
                Return ResourceManager.GetString("6410", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6411() As String
            Get
                Return ResourceManager.GetString("6411", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6412() As String
            Get
                Return ResourceManager.GetString("6412", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6413() As String
            Get
                Return ResourceManager.GetString("6413", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6414() As String
            Get
                Return ResourceManager.GetString("6414", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6415() As String
            Get
                Return ResourceManager.GetString("6415", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6416() As String
            Get
                Return ResourceManager.GetString("6416", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6417() As String
            Get
                Return ResourceManager.GetString("6417", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6418() As String
            Get
                Return ResourceManager.GetString("6418", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6419() As String
            Get
                Return ResourceManager.GetString("6419", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6421() As String
            Get
                Return ResourceManager.GetString("6421", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6422() As String
            Get
                Return ResourceManager.GetString("6422", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6423() As String
            Get
                Return ResourceManager.GetString("6423", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6424() As String
            Get
                Return ResourceManager.GetString("6424", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6425() As String
            Get
                Return ResourceManager.GetString("6425", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6426() As String
            Get
                Return ResourceManager.GetString("6426", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6427() As String
            Get
                Return ResourceManager.GetString("6427", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6428() As String
            Get
                Return ResourceManager.GetString("6428", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6429() As String
            Get
                Return ResourceManager.GetString("6429", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6432() As String
            Get
                Return ResourceManager.GetString("6432", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _649() As String
            Get
                Return ResourceManager.GetString("649", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6506() As String
            Get
                Return ResourceManager.GetString("6506", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6507() As String
            Get
                Return ResourceManager.GetString("6507", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6508() As String
            Get
                Return ResourceManager.GetString("6508", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6509() As String
            Get
                Return ResourceManager.GetString("6509", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6510() As String
            Get
                Return ResourceManager.GetString("6510", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6512() As String
            Get
                Return ResourceManager.GetString("6512", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6513() As String
            Get
                Return ResourceManager.GetString("6513", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6514() As String
            Get
                Return ResourceManager.GetString("6514", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6515() As String
            Get
                Return ResourceManager.GetString("6515", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6516() As String
            Get
                Return ResourceManager.GetString("6516", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6517() As String
            Get
                Return ResourceManager.GetString("6517", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6518() As String
            Get
                Return ResourceManager.GetString("6518", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6519() As String
            Get
                Return ResourceManager.GetString("6519", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6520() As String
            Get
                Return ResourceManager.GetString("6520", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6521() As String
            Get
                Return ResourceManager.GetString("6521", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6522() As String
            Get
                Return ResourceManager.GetString("6522", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6523() As String
            Get
                Return ResourceManager.GetString("6523", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6524() As String
            Get
                Return ResourceManager.GetString("6524", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6525() As String
            Get
                Return ResourceManager.GetString("6525", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6526() As String
            Get
                Return ResourceManager.GetString("6526", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6527() As String
            Get
                Return ResourceManager.GetString("6527", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6528() As String
            Get
                Return ResourceManager.GetString("6528", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6529() As String
            Get
                Return ResourceManager.GetString("6529", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6530() As String
            Get
                Return ResourceManager.GetString("6530", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6531() As String
            Get
                Return ResourceManager.GetString("6531", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6532() As String
            Get
                Return ResourceManager.GetString("6532", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6533() As String
            Get
                Return ResourceManager.GetString("6533", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6534() As String
            Get
                Return ResourceManager.GetString("6534", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6535() As String
            Get
                Return ResourceManager.GetString("6535", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6536() As String
            Get
                Return ResourceManager.GetString("6536", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6537() As String
            Get
                Return ResourceManager.GetString("6537", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6538() As String
            Get
                Return ResourceManager.GetString("6538", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6539() As String
            Get
                Return ResourceManager.GetString("6539", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6540() As String
            Get
                Return ResourceManager.GetString("6540", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6541() As String
            Get
                Return ResourceManager.GetString("6541", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6542() As String
            Get
                Return ResourceManager.GetString("6542", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6543() As String
            Get
                Return ResourceManager.GetString("6543", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6544() As String
            Get
                Return ResourceManager.GetString("6544", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6545() As String
            Get
                Return ResourceManager.GetString("6545", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6546() As String
            Get
                Return ResourceManager.GetString("6546", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6547() As String
            Get
                Return ResourceManager.GetString("6547", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6548() As String
            Get
                Return ResourceManager.GetString("6548", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6549() As String
            Get
                Return ResourceManager.GetString("6549", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6550() As String
            Get
                Return ResourceManager.GetString("6550", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6551() As String
            Get
                Return ResourceManager.GetString("6551", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6552() As String
            Get
                Return ResourceManager.GetString("6552", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6553() As String
            Get
                Return ResourceManager.GetString("6553", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6554() As String
            Get
                Return ResourceManager.GetString("6554", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6555() As String
            Get
                Return ResourceManager.GetString("6555", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6556() As String
            Get
                Return ResourceManager.GetString("6556", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6557() As String
            Get
                Return ResourceManager.GetString("6557", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6558() As String
            Get
                Return ResourceManager.GetString("6558", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6559() As String
            Get
                Return ResourceManager.GetString("6559", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6560() As String
            Get
                Return ResourceManager.GetString("6560", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6561() As String
            Get
                Return ResourceManager.GetString("6561", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6562() As String
            Get
                Return ResourceManager.GetString("6562", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6563() As String
            Get
                Return ResourceManager.GetString("6563", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6564() As String
            Get
                Return ResourceManager.GetString("6564", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6565() As String
            Get
                Return ResourceManager.GetString("6565", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6566() As String
            Get
                Return ResourceManager.GetString("6566", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6567() As String
            Get
                Return ResourceManager.GetString("6567", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6568() As String
            Get
                Return ResourceManager.GetString("6568", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6569() As String
            Get
                Return ResourceManager.GetString("6569", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6570() As String
            Get
                Return ResourceManager.GetString("6570", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6571() As String
            Get
                Return ResourceManager.GetString("6571", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6572() As String
            Get
                Return ResourceManager.GetString("6572", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6573() As String
            Get
                Return ResourceManager.GetString("6573", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6574() As String
            Get
                Return ResourceManager.GetString("6574", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6575() As String
            Get
                Return ResourceManager.GetString("6575", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6576() As String
            Get
                Return ResourceManager.GetString("6576", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6577() As String
            Get
                Return ResourceManager.GetString("6577", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6578() As String
            Get
                Return ResourceManager.GetString("6578", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6579() As String
            Get
                Return ResourceManager.GetString("6579", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6580() As String
            Get
                Return ResourceManager.GetString("6580", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6581() As String
            Get
                Return ResourceManager.GetString("6581", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6582() As String
            Get
                Return ResourceManager.GetString("6582", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6583() As String
            Get
                Return ResourceManager.GetString("6583", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6584() As String
            Get
                Return ResourceManager.GetString("6584", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6585() As String
            Get
                Return ResourceManager.GetString("6585", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6586() As String
            Get
                Return ResourceManager.GetString("6586", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6587() As String
            Get
                Return ResourceManager.GetString("6587", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6592() As String
            Get
                Return ResourceManager.GetString("6592", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6593() As String
            Get
                Return ResourceManager.GetString("6593", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6594() As String
            Get
                Return ResourceManager.GetString("6594", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6595() As String
            Get
                Return ResourceManager.GetString("6595", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6596() As String
            Get
                Return ResourceManager.GetString("6596", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6597() As String
            Get
                Return ResourceManager.GetString("6597", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6598() As String
            Get
                Return ResourceManager.GetString("6598", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6599() As String
            Get
                Return ResourceManager.GetString("6599", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6600() As String
            Get
                Return ResourceManager.GetString("6600", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6601() As String
            Get
                Return ResourceManager.GetString("6601", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6602() As String
            Get
                Return ResourceManager.GetString("6602", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6603() As String
            Get
                Return ResourceManager.GetString("6603", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6604() As String
            Get
                Return ResourceManager.GetString("6604", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6605() As String
            Get
                Return ResourceManager.GetString("6605", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6606() As String
            Get
                Return ResourceManager.GetString("6606", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6607() As String
            Get
                Return ResourceManager.GetString("6607", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6608() As String
            Get
                Return ResourceManager.GetString("6608", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6609() As String
            Get
                Return ResourceManager.GetString("6609", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6610() As String
            Get
                Return ResourceManager.GetString("6610", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6611() As String
            Get
                Return ResourceManager.GetString("6611", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6612() As String
            Get
                Return ResourceManager.GetString("6612", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6613() As String
            Get
                Return ResourceManager.GetString("6613", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6614() As String
            Get
                Return ResourceManager.GetString("6614", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6615() As String
            Get
                Return ResourceManager.GetString("6615", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6616() As String
            Get
                Return ResourceManager.GetString("6616", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6617() As String
            Get
                Return ResourceManager.GetString("6617", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6618() As String
            Get
                Return ResourceManager.GetString("6618", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6619() As String
            Get
                Return ResourceManager.GetString("6619", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6620() As String
            Get
                Return ResourceManager.GetString("6620", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6621() As String
            Get
                Return ResourceManager.GetString("6621", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6622() As String
            Get
                Return ResourceManager.GetString("6622", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6623() As String
            Get
                Return ResourceManager.GetString("6623", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6624() As String
            Get
                Return ResourceManager.GetString("6624", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6625() As String
            Get
                Return ResourceManager.GetString("6625", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6626() As String
            Get
                Return ResourceManager.GetString("6626", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6627() As String
            Get
                Return ResourceManager.GetString("6627", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6629() As String
            Get
                Return ResourceManager.GetString("6629", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6630() As String
            Get
                Return ResourceManager.GetString("6630", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6631() As String
            Get
                Return ResourceManager.GetString("6631", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6632() As String
            Get
                Return ResourceManager.GetString("6632", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6633() As String
            Get
                Return ResourceManager.GetString("6633", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6635() As String
            Get
                Return ResourceManager.GetString("6635", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6636() As String
            Get
                Return ResourceManager.GetString("6636", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6637() As String
            Get
                Return ResourceManager.GetString("6637", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6638() As String
            Get
                Return ResourceManager.GetString("6638", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6639() As String
            Get
                Return ResourceManager.GetString("6639", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6640() As String
            Get
                Return ResourceManager.GetString("6640", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6642() As String
            Get
                Return ResourceManager.GetString("6642", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6643() As String
            Get
                Return ResourceManager.GetString("6643", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6644() As String
            Get
                Return ResourceManager.GetString("6644", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6645() As String
            Get
                Return ResourceManager.GetString("6645", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6646() As String
            Get
                Return ResourceManager.GetString("6646", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6647() As String
            Get
                Return ResourceManager.GetString("6647", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6650() As String
            Get
                Return ResourceManager.GetString("6650", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6651() As String
            Get
                Return ResourceManager.GetString("6651", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6652() As String
            Get
                Return ResourceManager.GetString("6652", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6653() As String
            Get
                Return ResourceManager.GetString("6653", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6654() As String
            Get
                Return ResourceManager.GetString("6654", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6655() As String
            Get
                Return ResourceManager.GetString("6655", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6656() As String
            Get
                Return ResourceManager.GetString("6656", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6657() As String
            Get
                Return ResourceManager.GetString("6657", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6659() As String
            Get
                Return ResourceManager.GetString("6659", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _6660() As String
            Get
                Return ResourceManager.GetString("6660", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _683() As String
            Get
                Return ResourceManager.GetString("683", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _686() As String
            Get
                Return ResourceManager.GetString("686", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _7() As String
            Get
                Return ResourceManager.GetString("7", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _706() As String
            Get
                Return ResourceManager.GetString("706", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _736() As String
            Get
                Return ResourceManager.GetString("736", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _737() As String
            Get
                Return ResourceManager.GetString("737", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _739() As String
            Get
                Return ResourceManager.GetString("739", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _752() As String
            Get
                Return ResourceManager.GetString("752", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _753() As String
            Get
                Return ResourceManager.GetString("753", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _770() As String
            Get
                Return ResourceManager.GetString("770", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _781() As String
            Get
                Return ResourceManager.GetString("781", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _783() As String
            Get
                Return ResourceManager.GetString("783", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _786() As String
            Get
                Return ResourceManager.GetString("786", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _807() As String
            Get
                Return ResourceManager.GetString("807", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _808() As String
            Get
                Return ResourceManager.GetString("808", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _852() As String
            Get
                Return ResourceManager.GetString("852", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _853() As String
            Get
                Return ResourceManager.GetString("853", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _854() As String
            Get
                Return ResourceManager.GetString("854", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _856() As String
            Get
                Return ResourceManager.GetString("856", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _861() As String
            Get
                Return ResourceManager.GetString("861", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _862() As String
            Get
                Return ResourceManager.GetString("862", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _870() As String
            Get
                Return ResourceManager.GetString("870", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _872() As String
            Get
                Return ResourceManager.GetString("872", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _9() As String
            Get
                Return ResourceManager.GetString("9", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _92() As String
            Get
                Return ResourceManager.GetString("92", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _952() As String
            Get
                Return ResourceManager.GetString("952", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _999() As String
            Get
                Return ResourceManager.GetString("999", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
