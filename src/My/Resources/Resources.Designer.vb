Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("MineRo.Resources", GetType(Resources).Assembly)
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
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property AppName() As String
            Get
                Return ResourceManager.GetString("AppName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CaptionNICExplorer() As String
            Get
                Return ResourceManager.GetString("CaptionNICExplorer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DialogFileFilter() As String
            Get
                Return ResourceManager.GetString("DialogFileFilter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DialogFileNameLabel() As String
            Get
                Return ResourceManager.GetString("DialogFileNameLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DialogFileSelectionTitle() As String
            Get
                Return ResourceManager.GetString("DialogFileSelectionTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorBadProjectFile() As String
            Get
                Return ResourceManager.GetString("ErrorBadProjectFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorBadProjectFileParam() As String
            Get
                Return ResourceManager.GetString("ErrorBadProjectFileParam", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorCannotConnectToProjectDB() As String
            Get
                Return ResourceManager.GetString("ErrorCannotConnectToProjectDB", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorCircularRelationship() As String
            Get
                Return ResourceManager.GetString("ErrorCircularRelationship", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorDocumentDoesNotBelong() As String
            Get
                Return ResourceManager.GetString("ErrorDocumentDoesNotBelong", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorDocumentNotTreeView() As String
            Get
                Return ResourceManager.GetString("ErrorDocumentNotTreeView", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorExplorerNotOpen() As String
            Get
                Return ResourceManager.GetString("ErrorExplorerNotOpen", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorForeignShapes() As String
            Get
                Return ResourceManager.GetString("ErrorForeignShapes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorInvalidProperty() As String
            Get
                Return ResourceManager.GetString("ErrorInvalidProperty", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorMessageNotSamePage() As String
            Get
                Return ResourceManager.GetString("ErrorMessageNotSamePage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorMultipleParents() As String
            Get
                Return ResourceManager.GetString("ErrorMultipleParents", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorNegativeLevel() As String
            Get
                Return ResourceManager.GetString("ErrorNegativeLevel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorNoGuide() As String
            Get
                Return ResourceManager.GetString("ErrorNoGuide", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorNoLevel1() As String
            Get
                Return ResourceManager.GetString("ErrorNoLevel1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorNoProject() As String
            Get
                Return ResourceManager.GetString("ErrorNoProject", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorNoSelectionForDelete() As String
            Get
                Return ResourceManager.GetString("ErrorNoSelectionForDelete", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorPageHasTasksAlready() As String
            Get
                Return ResourceManager.GetString("ErrorPageHasTasksAlready", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorProjectFileDoesNotExist() As String
            Get
                Return ResourceManager.GetString("ErrorProjectFileDoesNotExist", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorProjectNotOpen() As String
            Get
                Return ResourceManager.GetString("ErrorProjectNotOpen", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorPropertyDoesNotExist() As String
            Get
                Return ResourceManager.GetString("ErrorPropertyDoesNotExist", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorPropertyNotFound() As String
            Get
                Return ResourceManager.GetString("ErrorPropertyNotFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorShapesNotItemShapes() As String
            Get
                Return ResourceManager.GetString("ErrorShapesNotItemShapes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorShapesNotOnSamePage() As String
            Get
                Return ResourceManager.GetString("ErrorShapesNotOnSamePage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorSpecifyProjectFile() As String
            Get
                Return ResourceManager.GetString("ErrorSpecifyProjectFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorUnableToGetItemName() As String
            Get
                Return ResourceManager.GetString("ErrorUnableToGetItemName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorUnableToGetItemResources() As String
            Get
                Return ResourceManager.GetString("ErrorUnableToGetItemResources", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorUnableToGetProjectTasks() As String
            Get
                Return ResourceManager.GetString("ErrorUnableToGetProjectTasks", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorUnableToLogException() As String
            Get
                Return ResourceManager.GetString("ErrorUnableToLogException", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorVisioVersion() As String
            Get
                Return ResourceManager.GetString("ErrorVisioVersion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorZeroLengthStringInput() As String
            Get
                Return ResourceManager.GetString("ErrorZeroLengthStringInput", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property HelpFileName() As String
            Get
                Return ResourceManager.GetString("HelpFileName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MenuItemAbout() As String
            Get
                Return ResourceManager.GetString("MenuItemAbout", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MenuItemmenuReport1() As String
            Get
                Return ResourceManager.GetString("MenuItemmenuReport1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MenuItemmenuReport2() As String
            Get
                Return ResourceManager.GetString("MenuItemmenuReport2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MenuItemSettings() As String
            Get
                Return ResourceManager.GetString("MenuItemSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MenuItemViewExplorer() As String
            Get
                Return ResourceManager.GetString("MenuItemViewExplorer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MenuTreeView() As String
            Get
                Return ResourceManager.GetString("MenuTreeView", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
