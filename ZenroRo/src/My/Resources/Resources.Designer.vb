Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ZenroRo.Resources", GetType(Resources).Assembly)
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
        
        '''<summary>
        '''  Looks up a localized string similar to Invalid character(s). Ranges must only contain numbers..
        '''</summary>
        Friend ReadOnly Property FrpInvalidCharacters() As String
            Get
                Return ResourceManager.GetString("FrpInvalidCharacters", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Each range must be surrounded by hyphens.  If you want a standalone hyphen, include it in brackets..
        '''</summary>
        Friend ReadOnly Property FrpMissingOutside() As String
            Get
                Return ResourceManager.GetString("FrpMissingOutside", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Only commas and ranges can follow a closing bracket..
        '''</summary>
        Friend ReadOnly Property FrpNoMatchingPrefix() As String
            Get
                Return ResourceManager.GetString("FrpNoMatchingPrefix", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Ranges must contain integer values..
        '''</summary>
        Friend ReadOnly Property FrpNonIntegerRangeValue() As String
            Get
                Return ResourceManager.GetString("FrpNonIntegerRangeValue", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Must contain only digits..
        '''</summary>
        Friend ReadOnly Property FrpOnlyDigitsAllowed() As String
            Get
                Return ResourceManager.GetString("FrpOnlyDigitsAllowed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Range starting numbers must be less than the ending numbers..
        '''</summary>
        Friend ReadOnly Property FrpStartGreaterThanEnd() As String
            Get
                Return ResourceManager.GetString("FrpStartGreaterThanEnd", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Mirror selection is only available for the &apos;{0}&apos; operation..
        '''</summary>
        Friend ReadOnly Property MirrorOnlyOperation() As String
            Get
                Return ResourceManager.GetString("MirrorOnlyOperation", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Specified move ({0}) is not available for mirror selection..
        '''</summary>
        Friend ReadOnly Property MirrorSingleMove() As String
            Get
                Return ResourceManager.GetString("MirrorSingleMove", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to OperationStatus objects must have a percentage value between 0 and 100..
        '''</summary>
        Friend ReadOnly Property OperationStatusInvalidPercentage() As String
            Get
                Return ResourceManager.GetString("OperationStatusInvalidPercentage", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to This programmer is no longer in use..
        '''</summary>
        Friend ReadOnly Property ProgrammerSingleUseMessage() As String
            Get
                Return ResourceManager.GetString("ProgrammerSingleUseMessage", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The maximum amount of tries has been reached..
        '''</summary>
        Friend ReadOnly Property SerialMaxTriesReached() As String
            Get
                Return ResourceManager.GetString("SerialMaxTriesReached", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Cannot change the port settings while the port is open..
        '''</summary>
        Friend ReadOnly Property SettingsWhilePortOpen() As String
            Get
                Return ResourceManager.GetString("SettingsWhilePortOpen", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
