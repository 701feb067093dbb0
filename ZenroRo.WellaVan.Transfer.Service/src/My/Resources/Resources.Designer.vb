Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("ZenroRo.WellaVan.Transfer.Service.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized string similar to No item with the specified id exists..
        '''</summary>
        Friend ReadOnly Property ItemIdNotFound() As String
            Get
                Return ResourceManager.GetString("ItemIdNotFound", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to No plug-in provides items of the specified type..
        '''</summary>
        Friend ReadOnly Property ProviderNotFound() As String
            Get
                Return ResourceManager.GetString("ProviderNotFound", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to WellaVan Transfer.
        '''</summary>
        Friend ReadOnly Property ServiceName() As String
            Get
                Return ResourceManager.GetString("ServiceName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sends tasks to their targets on schedule and serves the WellaVan Transfer client..
        '''</summary>
        Friend ReadOnly Property ServiceDescription() As String
            Get
                Return ResourceManager.GetString("ServiceDescription", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
