Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("ZenroRo.UI.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized string similar to The control property must belong to the control type or one of its base types..
        '''</summary>
        Friend ReadOnly Property PropUIInvalidProperty() As String
            Get
                Return ResourceManager.GetString("PropUIInvalidProperty", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to The control type must derive from System.Windows.Controls.Control..
        '''</summary>
        Friend ReadOnly Property PropUIInvalidType() As String
            Get
                Return ResourceManager.GetString("PropUIInvalidType", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
