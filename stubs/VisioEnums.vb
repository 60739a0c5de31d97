' Stand-in for Visio's type-library enums (Microsoft.Office.Interop.Visio): Visio's own numeric values.
' Values are those listed in Microsoft's Visio VBA reference (learn.microsoft.com/office/vba/api/visio.<enum>).
Namespace Microsoft.Office.Interop.Visio

    ''' <summary>
    ''' Each enum here holds only some of the members of Visio's enum of the same name. A member
    ''' that Visio defines but this stub lacks won't compile against it.
    ''' </summary>
    Public Enum VisBoundingBoxArgs
        visBBoxExtents = &H4
    End Enum

    Public Enum VisCellIndices
        ' Actions section
        visActionMenu = 0
        visActionPrompt = 1
        visActionAction = 3
        visActionChecked = 4
        visActionDisabled = 5
        visActionReadOnly = 6
        visActionInvisible = 7
        visActionBeginGroup = 8
        visActionTagName = 14
        visActionButtonFace = 15
        visActionSortKey = 16
        ' Connection Points section
        visCnnctX = 0
        visCnnctY = 1
        visCnnctDirX = 2
        visCnnctDirY = 3
        visCnnctType = 4
        visCnnctD = 5
        ' Controls section
        visCtlX = 0
        visCtlY = 1
        visCtlXDyn = 2
        visCtlYDyn = 3
        visCtlXCon = 4
        visCtlYCon = 5
        visCtlGlue = 6
        visCtlTip = 8
        ' Shape Data section
        visCustPropsValue = 0
        visCustPropsPrompt = 1
        visCustPropsLabel = 2
        visCustPropsFormat = 3
        visCustPropsSortKey = 4
        visCustPropsType = 5
        visCustPropsInvis = 6
        visCustPropsAsk = 7
        visCustPropsLangID = 14
        visCustPropsCalendar = 15
        ' Layers section
        visLayerColor = 2
        ' Smart Tags (Action Tags) section
        visSmartTagX = 0
        visSmartTagY = 1
        visSmartTagName = 2
        visSmartTagXJustify = 3
        visSmartTagYJustify = 4
        visSmartTagDisplayMode = 5
        visSmartTagButtonFace = 6
        visSmartTagDisabled = 7
        visSmartTagDescription = 15
        ' User-Defined Cells section
        visUserValue = 0
        visUserPrompt = 1
        ' Geometry section
        visX = 0
        visY = 1
        ' Shape Transform section
        visXFormPinX = 0
        visXFormPinY = 1
        visXFormLocPinX = 4
        visXFormLocPinY = 5
    End Enum

    Public Enum VisEventCodes
        visEvtCodeDocCreate = 1
        visEvtCodeDocOpen = 2
        visEvtCodeDocSave = 3
        visEvtCodeDocSaveAs = 4
        visEvtCodeWinSelChange = 701
        visEvtCodeBefWinSelDel = 702
        visEvtCodeWinPageTurn = 704
        visEvtCodeShapeBeforeTextEdit = 803
        visEvtCodeBefSelDel = 901
        visEvtWindow = 1
        visEvtDoc = 2
        visEvtMaster = 8
        visEvtBeforeQuit = 16
        visEvtPage = 16
        visEvtShape = 64
        visEvtText = 128
        visEvtWinActivate = 128
        visEvtConnect = 256
        visEvtMarker = 256
        visEvtNonePending = 512
        visEvtCell = 2048
        visEvtApp = 4096
        visEvtFormula = 4096
        visEvtMod = 8192
        visEvtDel = 16384
        visEvtAdd = 32768
    End Enum

    Public Enum VisExistsFlags
        visExistsAnywhere = 0
    End Enum

    Public Enum VisOpenSaveArgs
        visOpenRO = 2
        visOpenDocked = 4
    End Enum

    Public Enum VisPageTypes
        visTypeForeground = 1
        visTypeBackground = 2
        visTypeMarkup = 3
    End Enum

    Public Enum VisRowIndices
        visRowXFormOut = 1
        visRowXForm1D = 4
    End Enum

    Public Enum VisRowTags
        visTagDefault = 0
    End Enum

    Public Enum VisSectionIndices
        visSectionObject = 1
        visSectionConnectionPts = 7
        visSectionControls = 9
        visSectionAction = 240
        visSectionUser = 242
        visSectionProp = 243
        visSectionHyperlink = 244
        visSectionSmartTag = 247
    End Enum

    Public Enum VisSelectArgs
        visDeselect = 1
        visSelect = 2
        visSubSelect = 3
        visDeselectAll = 256
    End Enum

    Public Enum VisUICmds
        visCmdViewFitInWindow = 1033
    End Enum

    Public Enum VisUniqueIDArgs
        visGetGUID = 0
        visGetOrMakeGUID = 1
    End Enum

    Public Enum VisWindowStates
        visWSDockedRight = &H4
        visWSVisible = &H8000000
    End Enum

    Public Enum VisWinSubtypes
        visPageWin = 128
    End Enum

    Public Enum VisWinTypes
        visDrawing = 1
        visDockedStencilBuiltIn = 7
        visAnchorBarAddon = 10
    End Enum

End Namespace
