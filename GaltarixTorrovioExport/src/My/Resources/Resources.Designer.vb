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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Galtarix.Torrovio.Export.Resources", GetType(Resources).Assembly)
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
        '''  Looks up a localized string similar to Remaining documents were not sent because you clicked Cancel when prompted to repeat the last step..
        '''</summary>
        Friend ReadOnly Property CancelSave() As String
            Get
                Return ResourceManager.GetString("CancelSave", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to If you change the selected Method, existing links for the current Method will be lost. Continue anyway?.
        '''</summary>
        Friend ReadOnly Property ChangeMethod() As String
            Get
                Return ResourceManager.GetString("ChangeMethod", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The Torrovio URI has been changed. All mapped links will be deleted because they may change. Do you want to delete all Torrovio mapped links?.
        '''</summary>
        Friend ReadOnly Property ChangeWsdl() As String
            Get
                Return ResourceManager.GetString("ChangeWsdl", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Torrovio.
        '''</summary>
        Friend ReadOnly Property ConnectorName() As String
            Get
                Return ResourceManager.GetString("ConnectorName", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The previously saved links will be deleted for because one or more of them refer to a attribute(s) that has(have) been deleted..
        '''</summary>
        Friend ReadOnly Property DeletedLinkedAttribute() As String
            Get
                Return ResourceManager.GetString("DeletedLinkedAttribute", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to All table element mappings have to be mapped to the same table. &apos;{0}&apos; is mapped to multiple tables..
        '''</summary>
        Friend ReadOnly Property InvalidTableMappingError() As String
            Get
                Return ResourceManager.GetString("InvalidTableMappingError", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Method validation error in method &apos;{0}&apos;:
        '''
        '''{1}.
        '''</summary>
        Friend ReadOnly Property MethodValidationError() As String
            Get
                Return ResourceManager.GetString("MethodValidationError", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to A Method must be selected in order to export documents to Torrovio..
        '''</summary>
        Friend ReadOnly Property MissingMethodError() As String
            Get
                Return ResourceManager.GetString("MissingMethodError", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &apos;{1}&apos; must be mapped to a field in order to export documents to Torrovio..
        '''</summary>
        Friend ReadOnly Property RepositoryIdMissing() As String
            Get
                Return ResourceManager.GetString("RepositoryIdMissing", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Column &apos;{1}&apos; must be mapped to a field in step &apos;{0}&apos;..
        '''</summary>
        Friend ReadOnly Property RequiredColumnMissingError() As String
            Get
                Return ResourceManager.GetString("RequiredColumnMissingError", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Torrovio Connector has encountered an unrecoverable error. Restart Capture Administrator. If the error persists contact your Torrovio administrator..
        '''</summary>
        Friend ReadOnly Property UnhandledExceptionWarning() As String
            Get
                Return ResourceManager.GetString("UnhandledExceptionWarning", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The repository is being upgraded. The upgrade will not continue because this version of Galtarix Capture does not support upgrades from the current Galtarix Capture version of this repository. Contact Galtarix Support for instructions on upgrading..
        '''</summary>
        Friend ReadOnly Property UpgradeNotSupported() As String
            Get
                Return ResourceManager.GetString("UpgradeNotSupported", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
