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
                    resourceMan = New Global.System.Resources.ResourceManager("ZenroRo.WellaVan.Transfer.LiveData.Resources", GetType(Resources).Assembly)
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
        '''  Looks up a localized string similar to The source is only found among the task files of the service, so there is no source data to test here..
        '''</summary>
        Friend ReadOnly Property NoSourceDataMessage() As String
            Get
                Return ResourceManager.GetString("NoSourceDataMessage", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to The service has no provider for this source address..
        '''</summary>
        Friend ReadOnly Property NoSourceProviderMessage() As String
            Get
                Return ResourceManager.GetString("NoSourceProviderMessage", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to The source test failed: {0}.
        '''</summary>
        Friend ReadOnly Property SourceTestError() As String
            Get
                Return ResourceManager.GetString("SourceTestError", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to The source was tested successfully..
        '''</summary>
        Friend ReadOnly Property SourceTestSuccessful() As String
            Get
                Return ResourceManager.GetString("SourceTestSuccessful", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
