' Reads and writes rows in a Visio shape's ShapeSheet sections (Connection Points, User, Shape
' Data, Actions, Smart Tags and Controls) and also manages hyperlinks, layers, connector route
' style and an off-page connector setup. Each Add method makes sure its section exists, finds a
' row by name or by matching formulas, or else appends one, then writes the given values as
' formulas prefixed with "=". Each Get method returns the stored formulas of one row as an Object
' array whose size depends on the host version. Errors raised inside each method's main block go
' to LogException and DisplayException and become False or a partly filled array rather than being
' rethrown. AddOPC builds on AddUserCell and AddActionCell, and AddLinkHyperlinks builds on
' RemoveHyperlinks and AddHyperlink; both hyperlink helpers switch application events off and
' restore the earlier state afterward.
Imports System.Runtime.InteropServices
Imports Visio = Microsoft.Office.Interop.Visio

Public Class ShapeChanger

    ''' <summary>
    ''' Host application handle. Only GetPropCell and GetActionCell read its Version; every other
    ''' method asks the shape for its own Application. This property must therefore be set before
    ''' those two getters are called.
    ''' </summary>
    Private mvsoApplication As Visio.Application
    Friend Property Application() As Visio.Application
        Get
            Return mvsoApplication
        End Get
        Set(ByVal Value As Visio.Application)
            mvsoApplication = Value
        End Set
    End Property

    'Insert a new row in the Connection Points section of the shape
    Friend Function AddConnectionPtsCell(ByVal targetShape As Visio.IVShape, ByVal cellName As String _
                                         , ByVal xCell As String, ByVal yCell As String _
                                         , ByVal dirXCell As String, ByVal dirYCell As String _
                                         , ByVal connectionType As String, ByVal dCell As String) As Boolean

        ' vsoRow is the zero-based row that all six writes below target. Every branch either
        ' assigns it from a lookup or a newly added row, or throws into the catch.
        Dim vsoRow As Short
        Dim vsoSection As Short
        Dim i As Short
        Dim bFound As Boolean
        Dim bResult As Boolean
        Try
            bResult = True
            ' If the shape has no Connection Points section yet, one is created, and AddSection's
            ' return value replaces the index so the later CellsSRC calls use what the library
            ' returned.
            vsoSection = Visio.VisSectionIndices.visSectionConnectionPts
            If targetShape.SectionExists(vsoSection, Visio.VisExistsFlags.visExistsAnywhere) = 0 Then vsoSection = targetShape.AddSection(vsoSection)

            ' A numeric cellName is not used as a row name. Instead, the first existing row whose
            ' X and Y formulas equal xCell and yCell exactly (case-sensitive) is reused, so a
            ' repeated call with the same coordinates updates that point instead of adding a
            ' duplicate.
            If IsNumeric(cellName) Then
                ' The counter runs from 1 to RowCount but reads row i - 1, so with three rows it
                ' checks rows 0, 1 and 2. With no rows the body never runs.
                For i = 1 To targetShape.RowCount(vsoSection)
                    If targetShape.CellsSRC(vsoSection, i - 1, Visio.VisCellIndices.visX).FormulaU = xCell And _
                    targetShape.CellsSRC(vsoSection, i - 1, Visio.VisCellIndices.visY).FormulaU = yCell Then
                        vsoRow = i - 1
                        bFound = True
                        Exit For
                    End If
                Next
                ' With no match, a default row is added at index RowCount, after the last existing
                ' row; with two rows it lands at index 2.
                If Not bFound Then vsoRow = targetShape.AddRow(vsoSection, targetShape.RowCount(vsoSection), Visio.VisRowTags.visTagDefault)
            Else
                ' Named rows are addressed as Connections.<name>. An existing one is reused
                ' through its Cell.Row; otherwise AddNamedRow creates the row under that name.
                If targetShape.CellExistsU("Connections." & cellName, Visio.VisExistsFlags.visExistsAnywhere) Then
                    vsoRow = targetShape.Cells("Connections." & cellName).Row
                Else
                    vsoRow = targetShape.AddNamedRow(vsoSection, cellName, Visio.VisRowTags.visTagDefault)
                End If
            End If
            ' Each argument is stored as formula text by prefixing "=", so callers pass a number
            ' or a reference such as Width*0.5, not an evaluated value. An empty argument produces
            ' the string "=" alone.
            targetShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCnnctX).FormulaU = "=" & xCell
            targetShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCnnctY).FormulaU = "=" & yCell
            targetShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCnnctDirX).FormulaU = "=" & dirXCell
            targetShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCnnctDirY).FormulaU = "=" & dirYCell
            targetShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCnnctType).FormulaU = "=" & connectionType
            targetShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCnnctD).FormulaU = "=" & dCell
            bResult = True
        Catch ex As COMException
            LogException(ex)
            DisplayException(targetShape.Application, ex)
            Return False
        Catch ex As Exception
            LogException(ex)
            DisplayException(targetShape.Application, ex)
            Return False
        End Try
        ' bResult is True on every path that reaches here, so a False result can only come from
        ' the catch blocks.
        Return bResult

    End Function

    'Add user cell
    Friend Function AddUserCell(ByVal sourceShape As Visio.IVShape, ByVal cellName As String, ByVal prompt As String, ByVal value As String) As Boolean

        Dim vsoRow As Short
        Dim vsoSection As Short
        Dim bResult As Boolean
        Try
            bResult = True
            ' The User section is created on demand in the same way as the connection section,
            ' using the index AddSection returns.
            vsoSection = Visio.VisSectionIndices.visSectionUser
            If sourceShape.SectionExists(vsoSection, Visio.VisExistsFlags.visExistsAnywhere) = 0 Then vsoSection = sourceShape.AddSection(vsoSection)

            ' User.<name> identifies the row. Reusing an existing row makes a second call
            ' overwrite that row instead of failing on a duplicate name.
            If sourceShape.CellExistsU("User." & cellName, Visio.VisExistsFlags.visExistsAnywhere) Then
                vsoRow = sourceShape.Cells("User." & cellName).Row
            Else
                vsoRow = sourceShape.AddNamedRow(vsoSection, cellName, Visio.VisRowTags.visTagDefault)
            End If

            ' Prompt is always overwritten, but Value only when non-empty, so passing "" keeps any
            ' existing Value formula. A prompt passed as """OPC Shape ID""" is stored as ="OPC
            ' Shape ID", a quoted string literal.
            sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visUserPrompt).FormulaU = "=" & prompt
            If value.Length > 0 Then sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visUserValue).FormulaU = "=" & value

            bResult = True
        Catch ex As COMException
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
            Return False
        Catch ex As Exception
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
            Return False
        End Try
        Return bResult

    End Function

    ''' <summary>
    ''' Writes one Smart Tags row only when the shape's host reports a version above 10. On lower
    ''' versions nothing is touched and True is still returned.
    ''' </summary>
    Public Function AddSmartTagCell(ByVal sourceShape As Visio.IVShape, ByVal rowName As String _
                                    , ByVal xCell As String, ByVal yCell As String, ByVal tagName As String _
                                    , ByVal xJustifyCell As String, ByVal yJustifyCell As String _
                                    , ByVal displayMode As String, ByVal buttonFace As String _
                                    , ByVal tagDescription As String, ByVal disabledTag As String) As Boolean

        Dim vsoRow As Short
        Dim vsoSection As Short
        Dim i As Short
        Dim bFound As Boolean
        Dim bResult As Boolean
        Try
            If sourceShape.Application.Version > 10 Then
                bResult = True
                vsoSection = Visio.VisSectionIndices.visSectionSmartTag
                If sourceShape.SectionExists(vsoSection, Visio.VisExistsFlags.visExistsAnywhere) = 0 Then vsoSection = sourceShape.AddSection(vsoSection)

                ' For each row in turn, a RowName equal to rowName wins; failing that, a TagName
                ' formula equal to tagName wins. Both compare case-insensitively through UCase,
                ' and the first row matching either test is taken.
                For i = 1 To sourceShape.RowCount(vsoSection)
                    ' And evaluates both operands, so the row's RowName is read even when rowName
                    ' is empty; the name test then fails only because Length is 0.
                    If rowName.Length > 0 And UCase(sourceShape.CellsSRC(vsoSection, i - 1, Visio.VisCellIndices.visSmartTagName).RowName) = UCase(rowName) Then
                        vsoRow = i - 1
                        bFound = True
                        Exit For
                    ElseIf UCase(sourceShape.CellsSRC(vsoSection, i - 1, Visio.VisCellIndices.visSmartTagName).FormulaU) = UCase(tagName) Then
                        vsoRow = i - 1
                        bFound = True
                        Exit For
                    End If
                Next

                ' With no match, AddRow is given RowCount + 1 as the position, and its return
                ' value is the row used by all the writes below.
                If Not bFound Then vsoRow = sourceShape.AddRow(vsoSection, sourceShape.RowCount(vsoSection) + 1, Visio.VisRowTags.visTagDefault)

                sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visSmartTagX).FormulaU = "=" & xCell
                sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visSmartTagY).FormulaU = "=" & yCell
                sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visSmartTagName).FormulaU = "=" & tagName
                sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visSmartTagXJustify).FormulaU = "=" & xJustifyCell
                sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visSmartTagYJustify).FormulaU = "=" & yJustifyCell
                sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visSmartTagDisplayMode).FormulaU = "=" & displayMode
                sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visSmartTagButtonFace).FormulaU = "=" & buttonFace
                sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visSmartTagDescription).FormulaU = "=" & tagDescription
                sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visSmartTagDisabled).FormulaU = "=" & disabledTag

                ' A row name is applied only when rowName is non-empty and not numeric, so a
                ' numeric rowName serves only for lookup. Both the local and universal names are
                ' set to the same text through column 14 of the row.
                If rowName.Length > 0 And Not IsNumeric(rowName) Then
                    sourceShape.CellsSRC(vsoSection, vsoRow, 14).RowName = rowName
                    sourceShape.CellsSRC(vsoSection, vsoRow, 14).RowNameU = rowName
                End If

            End If
            ' This assignment sits outside the version test, so an older host also returns True
            ' without any write.
            bResult = True
        Catch ex As COMException
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
            Return False
        Catch ex As Exception
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
            Return False
        End Try
        Return bResult

    End Function

    'Add a new row in the Actions section of the shape
    Friend Function AddActionCell(ByVal sourceShape As Visio.IVShape, ByVal cellName As String _
                                  , ByVal actionCell As String, ByVal menuCell As String _
                                  , ByVal promptCell As String, ByVal checkedCell As String _
                                  , ByVal disabledCell As String, ByVal tagNameCell As String _
                                  , ByVal buttonFaceCell As String, ByVal sortKeyCell As String _
                                  , ByVal readOnlyCell As String, ByVal invisibleCell As String _
                                  , ByVal beginGroupCell As String) As Boolean

        Dim vsoRow As Short
        Dim vsoSection As Short
        Dim i As Short
        Dim bFound As Boolean
        Dim bResult As Boolean
        Try
            bResult = True
            vsoSection = Visio.VisSectionIndices.visSectionAction
            ' The Actions section is created on demand. Matching rules below depend on the host
            ' version reported by the shape's application.
            If sourceShape.SectionExists(vsoSection, Visio.VisExistsFlags.visExistsAnywhere) = 0 Then vsoSection = sourceShape.AddSection(vsoSection)
            For i = 1 To sourceShape.RowCount(vsoSection)
                ' On hosts above 10, a row matches by RowName when cellName is given, or else by
                ' both its Action and TagName formulas equalling actionCell and tagNameCell, all
                ' case-insensitively. On older hosts only an exact, case-sensitive Action formula
                ' match counts.
                If sourceShape.Application.Version > 10 Then
                    If cellName.Length > 0 And UCase(sourceShape.CellsSRC(vsoSection, i - 1, Visio.VisCellIndices.visActionAction).RowName) = UCase(cellName) Then
                        vsoRow = i - 1
                        bFound = True
                        Exit For
                    ElseIf UCase(sourceShape.CellsSRC(vsoSection, i - 1, Visio.VisCellIndices.visActionAction).FormulaU) = UCase(actionCell) Then
                        If UCase(sourceShape.CellsSRC(vsoSection, i - 1, Visio.VisCellIndices.visActionTagName).FormulaU) = UCase(tagNameCell) Then
                            vsoRow = i - 1
                            bFound = True
                            Exit For
                        End If
                    End If
                Else
                    If sourceShape.CellsSRC(vsoSection, i - 1, Visio.VisCellIndices.visActionAction).FormulaU = actionCell Then
                        vsoRow = i - 1
                        bFound = True
                        Exit For
                    End If
                End If
            Next
            ' With no match, the new row is requested at RowCount + 1. Its returned index receives
            ' every write that follows.
            If Not bFound Then vsoRow = sourceShape.AddRow(vsoSection, sourceShape.RowCount(vsoSection) + 1, Visio.VisRowTags.visTagDefault)
            ' Action, Menu, Prompt, Checked and Disabled are always written, so an empty argument
            ' becomes a bare "=". The remaining cells are written only on newer hosts and only
            ' when non-empty.
            sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visActionAction).FormulaU = "=" & actionCell
            sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visActionMenu).FormulaU = "=" & menuCell
            sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visActionPrompt).FormulaU = "=" & promptCell
            sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visActionChecked).FormulaU = "=" & checkedCell
            sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visActionDisabled).FormulaU = "=" & disabledCell
            If sourceShape.Application.Version > 10 Then
                ' As in AddSmartTagCell, a numeric or empty cellName only drives lookup and never
                ' becomes the row name.
                If cellName.Length > 0 And Not IsNumeric(cellName) Then
                    sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visActionTagName).RowName = cellName
                    sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visActionTagName).RowNameU = cellName
                End If
                ' Setting TagName makes the row findable again by the Action plus TagName test
                ' above, even when no row name was given.
                If tagNameCell.Length > 0 Then sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visActionTagName).FormulaU = "=" & tagNameCell
                If buttonFaceCell.Length > 0 Then sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visActionButtonFace).FormulaU = "=" & buttonFaceCell
                If sortKeyCell.Length > 0 Then sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visActionSortKey).FormulaU = "=" & sortKeyCell
                If readOnlyCell.Length > 0 Then sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visActionReadOnly).FormulaU = "=" & readOnlyCell
                If invisibleCell.Length > 0 Then sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visActionInvisible).FormulaU = "=" & invisibleCell
                If beginGroupCell.Length > 0 Then sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visActionBeginGroup).FormulaU = "=" & beginGroupCell
            End If
            bResult = True
        Catch ex As COMException
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
            Return False
        Catch ex As Exception
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
            Return False
        End Try
        Return bResult

    End Function

    ''' <summary>
    ''' Creates or updates a Prop.&lt;cellName&gt; row. Any text argument left empty, and a cellType
    ''' below 0, leaves that cell untouched, so a caller can change one field without knowing the
    ''' others.
    ''' </summary>
    Friend Function AddPropCell(ByVal sourceShape As Visio.IVShape, ByVal cellName As String, ByVal label As String, ByVal prompt As String _
                                , ByVal cellType As Integer, ByVal format As String, ByVal sortKey As String, ByVal value As String _
                                , ByVal invisible As String, ByVal verify As String, ByVal languageId As String _
                                , ByVal calendar As String) As Boolean


        Dim vsoRow As Short
        Dim vsoSection As Short
        Dim bResult As Boolean
        Try
            bResult = True
            vsoSection = Visio.VisSectionIndices.visSectionProp
            If sourceShape.SectionExists(vsoSection, Visio.VisExistsFlags.visExistsAnywhere) = 0 Then vsoSection = sourceShape.AddSection(vsoSection)

            ' An existing Prop row is reused by name; otherwise a named row is added, so a
            ' repeated call never creates a second row with the same name.
            If sourceShape.CellExistsU("Prop." & cellName, Visio.VisExistsFlags.visExistsAnywhere) Then
                vsoRow = sourceShape.Cells("Prop." & cellName).Row
            Else
                vsoRow = sourceShape.AddNamedRow(vsoSection, cellName, Visio.VisRowTags.visTagDefault)
            End If
            If label.Length > 0 Then sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsLabel).FormulaU = "=" & label
            If prompt.Length > 0 Then sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsPrompt).FormulaU = "=" & prompt
            ' cellType is an Integer and is written as its decimal text, so 2 becomes "=2". Zero
            ' is still written; only negative values are skipped.
            If cellType > -1 Then sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsType).FormulaU = "=" & cellType
            If format.Length > 0 Then sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsFormat).FormulaU = "=" & format
            If sortKey.Length > 0 Then sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsSortKey).FormulaU = "=" & sortKey
            If value.Length > 0 Then sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsValue).FormulaU = "=" & value
            If invisible.Length > 0 Then sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsInvis).FormulaU = "=" & invisible
            If verify.Length > 0 Then sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsAsk).FormulaU = "=" & verify
            If languageId.Length > 0 Then sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsLangID).FormulaU = "=" & languageId
            If calendar.Length > 0 Then sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsCalendar).FormulaU = "=" & calendar

            bResult = True
        Catch ex As COMException
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
            Return False
        Catch ex As Exception
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
            Return False
        End Try
        Return bResult

    End Function

    ''' <summary>
    ''' Adds or updates one row in the Controls section. An existing row is reused when its X and Y
    ''' formulas equal sX and sY exactly, the same way AddConnectionPtsCell matches points.
    ''' </summary>
    Friend Function AddControl(ByVal sourceShape As Visio.IVShape _
                                                , ByVal sX As String, ByVal sY As String _
                                                , ByVal sXDynamics As String, ByVal sYDynamics As String _
                                                , ByVal sXBehaviour As String, ByVal sYBehaviour As String _
                                                , ByVal sCanGlue As String, ByVal sTip As String) As Boolean

        Dim vsoRow As Short
        Dim vsoSection As Short
        Dim i As Short
        Dim bFound As Boolean
        Dim bResult As Boolean
        Try
            bResult = True
            vsoSection = Visio.VisSectionIndices.visSectionControls
            If sourceShape.SectionExists(vsoSection, Visio.VisExistsFlags.visExistsAnywhere) = 0 Then vsoSection = sourceShape.AddSection(vsoSection)

            For i = 1 To sourceShape.RowCount(vsoSection)
                If sourceShape.CellsSRC(vsoSection, i - 1, Visio.VisCellIndices.visX).FormulaU = sX And _
                sourceShape.CellsSRC(vsoSection, i - 1, Visio.VisCellIndices.visY).FormulaU = sY Then
                    vsoRow = i - 1
                    bFound = True
                    Exit For
                End If
            Next
            ' With no match, the new row is requested at index RowCount, after the last row.
            If Not bFound Then vsoRow = sourceShape.AddRow(vsoSection, sourceShape.RowCount(vsoSection), Visio.VisRowTags.visTagDefault)
            ' All eight control cells are written unconditionally, so empty arguments are stored
            ' as "=".
            sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCtlX).FormulaU = "=" & sX
            sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCtlY).FormulaU = "=" & sY
            sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCtlXDyn).FormulaU = "=" & sXDynamics
            sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCtlYDyn).FormulaU = "=" & sYDynamics
            sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCtlXCon).FormulaU = "=" & sXBehaviour
            sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCtlYCon).FormulaU = "=" & sYBehaviour
            sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCtlGlue).FormulaU = "=" & sCanGlue
            sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCtlTip).FormulaU = "=" & sTip
            bResult = True
        Catch ex As COMException
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
            Return False
        Catch ex As Exception
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
            Return False
        End Try
        Return bResult

    End Function

    ''' <summary>
    ''' Returns the formulas of Prop.&lt;cellName&gt; in this order: Value, Prompt, Label, Type,
    ''' Format, SortKey, Invisible, Ask, then LangID and Calendar on newer hosts. Returns Nothing
    ''' when the section or the row is missing, whereas the other getters return a one-slot array.
    ''' </summary>
    Friend Function GetPropCell(ByVal sourceShape As Visio.IVShape, ByVal cellName As String) As Object()

        Dim vsoRow As Short
        Dim vsoSection As Short
        Dim iCellNumber As Integer
        Dim results() As Object
        iCellNumber = 0
        Try
            ' Until the row is found the array has a single empty slot, which is what a caller
            ' receives if an exception occurs before the resize.
            ReDim results(iCellNumber)
            vsoSection = Visio.VisSectionIndices.visSectionProp        'Any variable with custom prompt is inside Cutsom Properties section
            If sourceShape.SectionExists(vsoSection, Visio.VisExistsFlags.visExistsAnywhere) = 0 Then Return (Nothing)
            If sourceShape.CellExistsU("Prop." & cellName, Visio.VisExistsFlags.visExistsAnywhere) Then
                vsoRow = sourceShape.Cells("Prop." & cellName).Row
                ' Upper bound 7 gives 8 slots on hosts below version 11, and 9 gives 10 slots
                ' otherwise. ReDim without Preserve discards the earlier placeholder slot.
                If sourceShape.Application.Version < 11 Then iCellNumber = 7 Else iCellNumber = 9
                ReDim results(iCellNumber)
            Else
                Return (Nothing)
            End If
            results(0) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsValue).FormulaU
            results(1) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsPrompt).FormulaU
            results(2) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsLabel).FormulaU
            results(3) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsType).FormulaU
            results(4) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsFormat).FormulaU
            results(5) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsSortKey).FormulaU
            results(6) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsInvis).FormulaU
            results(7) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsAsk).FormulaU
            ' The last two slots are filled according to the Application property's version, while
            ' the array size above follows the shape's own application.
            If mvsoApplication.Version > 10 Then
                results(8) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsLangID).FormulaU
                results(9) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCustPropsCalendar).FormulaU
            End If

        Catch ex As COMException
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
        Catch ex As Exception
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
        End Try

        ' If a read fails partway, control falls through the catch to here, and the array comes
        ' back with the earlier slots filled and the rest Nothing.
        Return results

    End Function

    Friend Function GetUserCell(ByVal sourceShape As Visio.IVShape, ByVal cellName As String) As Object()

        Dim vsoRow As Short
        Dim vsoSection As Short
        Dim iCellNumber As Integer
        Dim results() As Object
        iCellNumber = 0
        Try
            ReDim results(iCellNumber)
            vsoSection = Visio.VisSectionIndices.visSectionUser
            ' If the section or row is missing, returns the one-slot array, which holds
            ' Nothing.
            If sourceShape.SectionExists(vsoSection, Visio.VisExistsFlags.visExistsAnywhere) = 0 Then GoTo cleanup
            ' CellExistsU returns a numeric flag, and any non-zero value is taken as present.
            If sourceShape.CellExistsU("User." & cellName, Visio.VisExistsFlags.visExistsAnywhere) <> 0 Then
                vsoRow = sourceShape.Cells("User." & cellName).Row
                iCellNumber = 1
            Else
                GoTo cleanup
            End If
            ' Two slots are returned, the Prompt formula at index 0 and the Value formula at index
            ' 1, matching AddUserCell's prompt-then-value argument order.
            ReDim results(iCellNumber)
            results(0) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visUserPrompt).FormulaU
            results(1) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visUserValue).FormulaU
        Catch ex As COMException
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
        Catch ex As Exception
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
        End Try
' Early exits jump here with the array still holding one Nothing slot.
cleanup:
        Return results

    End Function

    ''' <summary>
    ''' Reads one Actions row chosen by sourceRow, a zero-based index. On newer hosts, a cellName
    ''' naming an existing Actions row overrides sourceRow.
    ''' </summary>
    Friend Function GetActionCell(ByVal sourceShape As Visio.IVShape, ByVal sourceRow As Short _
                                  , ByVal cellName As String) As Object()

        ' Not assigned before the first ReDim; as an Integer local it starts at 0, so the initial
        ' array has one slot.
        Dim iCellNumber As Integer
        Dim results() As Object
        Dim vsoSection As Short

        Try
            ReDim results(iCellNumber)
            vsoSection = Visio.VisSectionIndices.visSectionAction
            If sourceShape.SectionExists(vsoSection, Visio.VisExistsFlags.visExistsAnywhere) = 0 Then GoTo cleanup

            ' And does not short-circuit, so cellName.Length is evaluated on every host. A Nothing
            ' cellName therefore raises an exception that the catch logs.
            If sourceShape.Application.Version > 10 And cellName.Length > 0 Then
                If sourceShape.CellExistsU("Actions." & cellName, Visio.VisExistsFlags.visExistsAnywhere) Then
                    sourceRow = sourceShape.Cells("Actions." & cellName).Row
                End If
            End If

            ' The existence of column 0 at sourceRow is the test for a valid row. A row past the
            ' end jumps to cleanup with the single empty slot.
            If sourceShape.CellsSRCExists(vsoSection, sourceRow, 0, Visio.VisExistsFlags.visExistsAnywhere) Then
                If sourceShape.Application.Version > 10 Then
                    ' Upper bound 10 gives 11 slots: the five base cells, then TagName,
                    ' ButtonFace, SortKey, ReadOnly, Invisible and BeginGroup. Older hosts get 5
                    ' slots holding only the base cells.
                    iCellNumber = 10
                Else
                    iCellNumber = 4
                End If
            Else
                GoTo cleanup
            End If
            ReDim results(iCellNumber)
            results(0) = sourceShape.CellsSRC(vsoSection, sourceRow, Visio.VisCellIndices.visActionAction).FormulaU
            results(1) = sourceShape.CellsSRC(vsoSection, sourceRow, Visio.VisCellIndices.visActionMenu).FormulaU
            results(2) = sourceShape.CellsSRC(vsoSection, sourceRow, Visio.VisCellIndices.visActionPrompt).FormulaU
            results(3) = sourceShape.CellsSRC(vsoSection, sourceRow, Visio.VisCellIndices.visActionChecked).FormulaU
            results(4) = sourceShape.CellsSRC(vsoSection, sourceRow, Visio.VisCellIndices.visActionDisabled).FormulaU
            ' Like GetPropCell, the extra slots depend on the Application property's version,
            ' while the size above came from the shape's application.
            If mvsoApplication.Version > 10 Then
                results(5) = sourceShape.CellsSRC(vsoSection, sourceRow, Visio.VisCellIndices.visActionTagName).FormulaU
                results(6) = sourceShape.CellsSRC(vsoSection, sourceRow, Visio.VisCellIndices.visActionButtonFace).FormulaU
                results(7) = sourceShape.CellsSRC(vsoSection, sourceRow, Visio.VisCellIndices.visActionSortKey).FormulaU
                results(8) = sourceShape.CellsSRC(vsoSection, sourceRow, Visio.VisCellIndices.visActionReadOnly).FormulaU
                results(9) = sourceShape.CellsSRC(vsoSection, sourceRow, Visio.VisCellIndices.visActionInvisible).FormulaU
                results(10) = sourceShape.CellsSRC(vsoSection, sourceRow, Visio.VisCellIndices.visActionBeginGroup).FormulaU
            End If
        Catch ex As COMException
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
        Catch ex As Exception
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
        End Try
cleanup:
        Return results

    End Function

    ''' <summary>
    ''' Returns the nine Smart Tags formulas in the order AddSmartTagCell takes them: X, Y, TagName,
    ''' XJustify, YJustify, DisplayMode, ButtonFace, Description and Disabled. On hosts at version
    ''' 10 or below, it returns the one-slot array without reading the shape.
    ''' </summary>
    Friend Function GetSmartTagCell(ByVal sourceShape As Visio.IVShape, ByVal rowNumber As Short _
                                    , ByVal cellName As String) As Object()

        Dim iCellNumber As Integer
        Dim results() As Object
        Dim vsoSection As Short
        iCellNumber = 0
        Try
            ReDim results(iCellNumber)
            If sourceShape.Application.Version > 10 Then
                vsoSection = Visio.VisSectionIndices.visSectionSmartTag
                If sourceShape.SectionExists(vsoSection, Visio.VisExistsFlags.visExistsAnywhere) = 0 Then GoTo cleanup

                ' A non-empty cellName naming an existing SmartTags row replaces rowNumber.
                ' Otherwise the zero-based rowNumber is used as given.
                If sourceShape.Application.Version > 10 And cellName.Length > 0 Then
                    If sourceShape.CellExistsU("SmartTags." & cellName, Visio.VisExistsFlags.visExistsAnywhere) Then
                        rowNumber = sourceShape.Cells("SmartTags." & cellName).Row
                    End If
                End If

                ' The array grows to 9 entries only when column 0 of the row exists.
                If sourceShape.CellsSRCExists(vsoSection, rowNumber, 0, Visio.VisExistsFlags.visExistsAnywhere) Then
                    iCellNumber = 8
                Else
                    GoTo cleanup
                End If
                ReDim results(iCellNumber)
                results(0) = sourceShape.CellsSRC(vsoSection, rowNumber, Visio.VisCellIndices.visSmartTagX).FormulaU
                results(1) = sourceShape.CellsSRC(vsoSection, rowNumber, Visio.VisCellIndices.visSmartTagY).FormulaU
                results(2) = sourceShape.CellsSRC(vsoSection, rowNumber, Visio.VisCellIndices.visSmartTagName).FormulaU
                results(3) = sourceShape.CellsSRC(vsoSection, rowNumber, Visio.VisCellIndices.visSmartTagXJustify).FormulaU
                results(4) = sourceShape.CellsSRC(vsoSection, rowNumber, Visio.VisCellIndices.visSmartTagYJustify).FormulaU
                results(5) = sourceShape.CellsSRC(vsoSection, rowNumber, Visio.VisCellIndices.visSmartTagDisplayMode).FormulaU
                results(6) = sourceShape.CellsSRC(vsoSection, rowNumber, Visio.VisCellIndices.visSmartTagButtonFace).FormulaU
                results(7) = sourceShape.CellsSRC(vsoSection, rowNumber, Visio.VisCellIndices.visSmartTagDescription).FormulaU
                results(8) = sourceShape.CellsSRC(vsoSection, rowNumber, Visio.VisCellIndices.visSmartTagDisabled).FormulaU
            End If

        Catch ex As COMException
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
        Catch ex As Exception
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
        End Try
cleanup:
        Return results

    End Function

    ''' <summary>
    ''' Returns six formulas of one Connection Points row, X, Y, DirX, DirY, Type and D, in the same
    ''' order as AddConnectionPtsCell's parameters.
    ''' </summary>
    Friend Function GetConnectionCell(ByVal sourceShape As Visio.IVShape _
                                      , ByVal cellName As String) As Object()

        Dim iCellNumber As Integer = 0
        Dim results() As Object
        Try
            ReDim results(iCellNumber)
            Dim vsoRow As Short
            Dim vsoSection As Short
            vsoSection = Visio.VisSectionIndices.visSectionConnectionPts
            If sourceShape.SectionExists(vsoSection, Visio.VisExistsFlags.visExistsAnywhere) = 0 Then GoTo cleanup

            ' A numeric cellName is a one-based row number, so "3" reads row index 2. A number
            ' beyond the rows makes the reads fail after the resize, and the catch then returns
            ' six empty slots.
            If IsNumeric(cellName) Then
                vsoRow = CType(cellName, Short) - 1
                iCellNumber = 5
            Else
                ' A non-numeric name must exist as Connections.<name>; otherwise the one-slot
                ' array is returned.
                If sourceShape.CellExistsU("Connections." & cellName, Visio.VisExistsFlags.visExistsAnywhere) Then
                    vsoRow = sourceShape.Cells("Connections." & cellName).Row
                    iCellNumber = 5
                Else
                    GoTo cleanup
                End If
            End If
            ReDim results(iCellNumber)
            results(0) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCnnctX).FormulaU
            results(1) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCnnctY).FormulaU
            results(2) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCnnctDirX).FormulaU
            results(3) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCnnctDirY).FormulaU
            results(4) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCnnctType).FormulaU
            results(5) = sourceShape.CellsSRC(vsoSection, vsoRow, Visio.VisCellIndices.visCnnctD).FormulaU

        Catch ex As COMException
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
        Catch ex As Exception
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
        End Try
cleanup:
        Return results

    End Function

    ''' <summary>
    ''' Writes fixed formulas to the ShapeRouteStyle and ConLineRouteExt cells for each style.
    ''' AsPage writes a bare "=" to both cells, and a lineStyle value not listed leaves the shape
    ''' unchanged.
    ''' </summary>
    Friend Sub SetLineRouteStyle(ByVal targetShape As Visio.IVShape, ByVal lineStyle As Common.EnumLineStyle)

        Try
            Select Case lineStyle
                Case EnumLineStyle.AsPage
                    With targetShape
                        .Cells("ShapeRouteStyle").FormulaU = "="
                        .Cells("ConLineRouteExt").FormulaU = "="
                    End With
                ' RightAngled and Curved share ShapeRouteStyle 1 and differ only in
                ' ConLineRouteExt (1 versus 2). Straight shares ConLineRouteExt 1 with RightAngled
                ' but uses 16.
                Case EnumLineStyle.RightAngled
                    With targetShape
                        .Cells("ShapeRouteStyle").FormulaU = "=1"
                        .Cells("ConLineRouteExt").FormulaU = "=1"
                    End With
                Case EnumLineStyle.Straight
                    With targetShape
                        .Cells("ShapeRouteStyle").FormulaU = "=16"
                        .Cells("ConLineRouteExt").FormulaU = "=1"
                    End With
                Case EnumLineStyle.Curved
                    With targetShape
                        .Cells("ShapeRouteStyle").FormulaU = "=1"
                        .Cells("ConLineRouteExt").FormulaU = "=2"
                    End With
            End Select
        Catch ex As COMException
            LogException(ex)
            DisplayException(targetShape.Application, ex)
        Catch ex As Exception
            LogException(ex)
            DisplayException(targetShape.Application, ex)
        End Try

    End Sub

    'Sub procedure to setup a ShapeSheet Hyperlinks for a shape.
    'Description and last modified date can be optionally left blank
    Friend Overloads Sub AddLinkHyperlinks(ByVal sourceShape As Visio.Shape)
        ' With empty descriptions, AddHyperlink fills each link's description with its page/shape
        ' text.
        AddLinkHyperlinks(sourceShape, "", "")
    End Sub

    ''' <summary>
    ''' Replaces all hyperlinks on a connector with one link to each glued end shape, using the two
    ''' descriptions for the begin end and the end end respectively.
    ''' </summary>
    Friend Overloads Sub AddLinkHyperlinks(ByVal sourceShape As Visio.Shape, ByVal firstDescription As String, ByVal secondDescription As String)
        Dim vsoCnx As Visio.Connect
        Dim bShape As Visio.Shape = Nothing
        Dim eShape As Visio.Shape = Nothing

        Try
            ' Only 1-D shapes are processed; a 2-D shape returns with its hyperlinks untouched.
            If sourceShape.OneD Then
                ' Each Connect's FromCell shows which end is glued: BeginX yields the begin shape
                ' and EndX the end shape. If several connects name the same end, the last one
                ' wins.
                For Each vsoCnx In sourceShape.Connects
                    If vsoCnx.FromCell.Name = "BeginX" Then
                        bShape = vsoCnx.ToSheet
                    ElseIf vsoCnx.FromCell.Name = "EndX" Then
                        eShape = vsoCnx.ToSheet
                    End If
                Next
                'Remove any existing Hyperlinks first
                RemoveHyperlinks(sourceShape)
                ' An unglued end stays Nothing and gets no link. No link is added at all when
                ' Object.Equals reports both ends equal, so a connector glued at both ends to one
                ' shape ends up without hyperlinks.
                If bShape IsNot Nothing Then
                    If Not Object.Equals(bShape, eShape) Then
                        ' Name and address are passed empty, so AddHyperlink skips its name search
                        ' and always adds a new hyperlink row that points at the end shape.
                        AddHyperlink(sourceShape, bShape, "", firstDescription, "", "")
                    End If
                End If

                If eShape IsNot Nothing Then
                    If Not Object.Equals(bShape, eShape) Then
                        AddHyperlink(sourceShape, eShape, "", secondDescription, "", "")
                    End If
                End If
            End If
        Catch ex As COMException
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
        Catch ex As Exception
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Prepares off-page connector cells on the primary selected shape, either on an opened copy of
    ''' its master (useMaster) or on the instance itself. When triggerFormula is set, it then
    ''' triggers the Create action found on sourceShape.
    ''' </summary>
    Friend Sub AddOPC(ByVal sourceShape As Visio.IVShape, ByVal useMaster As Boolean, ByVal triggerFormula As Boolean)

        Dim bResult As Boolean
        Dim vsoCell As Visio.Cell
        Dim vsoMaster As Visio.Master
        Dim formula As String
        Dim opcShape As Visio.Shape
        Try
            opcShape = Nothing
            vsoMaster = Nothing
            vsoCell = Nothing
            ' Exits without doing anything unless the active window is a drawing window with a
            ' selection whose primary item has a master.
            If sourceShape.Application.ActiveWindow.Type <> Visio.VisWinTypes.visDrawing Then Exit Sub
            If sourceShape.Application.ActiveWindow.Selection.Count = 0 Then Exit Sub
            If sourceShape.Application.ActiveWindow.Selection.PrimaryItem.Master Is Nothing Then Exit Sub
            If useMaster Then
                ' Master.Open gives an editable copy of the master. Edits go to that copy and
                ' reach the document master when the copy is closed further down.
                vsoMaster = sourceShape.Application.ActiveWindow.Selection.PrimaryItem.Master.Open
                ' The first shape of the opened copy is the one edited.
                opcShape = vsoMaster.Shapes.Item(1)
                If opcShape.SectionExists(Visio.VisSectionIndices.visSectionHyperlink, Visio.VisExistsFlags.visExistsAnywhere) Then
                    If opcShape.CellExistsU("Hyperlinks.OffPageConnector", Visio.VisExistsFlags.visExistsAnywhere) Then
                        'We need to close this master to stop hyperlinks being added to a previous version of the OPC, then open it afresh
                        Try
                            vsoMaster.Close()
                        Catch ex As Exception
                            ' A failure to close goes on to the outer catch, which logs it and
                            ' ends the method before any cell is written.
                            Throw ex
                        End Try
                        vsoMaster = sourceShape.Application.ActiveWindow.Selection.PrimaryItem.Master.Open
                        opcShape = vsoMaster.Shapes.Item(1)
                    End If
                End If
            Else
                ' Without useMaster, the selected shape itself is edited, so the change stays on
                ' that one instance.
                opcShape = sourceShape.Application.ActiveWindow.Selection.PrimaryItem
                If opcShape.SectionExists(Visio.VisSectionIndices.visSectionHyperlink, Visio.VisExistsFlags.visExistsAnywhere) <> 0 Then
                    If opcShape.CellExistsU("Hyperlinks.OffPageConnector", Visio.VisExistsFlags.visExistsAnywhere) Then
                    End If
                End If
            End If
            'Add shape data fields
            bResult = AddUserCell(opcShape, "OPCShapeID", """OPC Shape ID""", "")
            ' Three User cells start with empty values and hold the reference IDs that the action
            ' and double-click formulas test.
            bResult = AddUserCell(opcShape, "OPCDPageID", """OPCD Page ID""", "")
            bResult = AddUserCell(opcShape, "OPCDShapeID", """OPCD Shape ID""", "")
            formula = "RUNADDONWARGS(""OPC"",""/CMD=1"")"
            ' The Create action is disabled while User.OPCShapeID is non-empty, through
            ' NOT(STRSAME(User.OPCShapeID,"")). Its checked cell and every newer-host cell are
            ' left blank.
            bResult = AddActionCell(opcShape, "CreateOPC", formula, """Create off-page reference""", """Create off-page reference""", "", "NOT(STRSAME(User.OPCShapeID,""""))", "", "", "", "", "", "")
            formula = "SETF(GetRef(User.OPCShapeID),"""")+SETF(GetRef(User.OPCDPageID),"""")+SETF(GetRef(User.OPCDShapeID),"""")+SETF(GetRef(Hyperlink.OffPageConnector.SubAddress),"""")"
            ' The Reset action is disabled while User.OPCShapeID is empty, so exactly one of
            ' Create and Reset is enabled at a time. Its formula uses SETF to clear the three User
            ' cells and the OffPageConnector hyperlink's SubAddress.
            bResult = AddActionCell(opcShape, "ResetOPC", formula, """Reset off-page reference""", """Reset off-page reference""", "", "(STRSAME(User.OPCShapeID,""""))", "", "", "", "", "", "")
            ' On double-click, the text window opens while no reference is stored; otherwise the
            ' add-on runs with /CMD=2.
            formula = "IF(STRSAME(User.OPCShapeID,""""),OPENTEXTWIN(),RUNADDONWARGS(""OPC"",""/CMD=2""))"
            'Add Double Click Event
            opcShape.Cells("EventDblClick").FormulaForceU = formula
            ' EventDblClick was written with FormulaForceU, so a guarded cell is overwritten too.
            ' With useMaster, MatchByName is set on the copy before Close applies the edits.
            If useMaster Then
                vsoMaster.MatchByName = 1
                'Refresh the Master on only the active page
                vsoMaster.Close()
            End If
            'Find Formula row index for 'Create off-page reference'
            formula = "RUNADDONWARGS(""OPC"",""/CMD=1"")"
            ' The search runs on sourceShape, not on the opcShape edited above. Rows are checked
            ' from index 0 to RowCount - 1 with a case-insensitive formula compare, and with no
            ' rows vsoCell stays Nothing.
            For i As Short = 0 To sourceShape.RowCount(Visio.VisSectionIndices.visSectionAction) - 1
                If UCase(sourceShape.CellsSRC(Visio.VisSectionIndices.visSectionAction, i, Visio.VisCellIndices.visActionAction).FormulaU) = UCase(formula) Then
                    vsoCell = sourceShape.CellsSRC(Visio.VisSectionIndices.visSectionAction, i, Visio.VisCellIndices.visActionAction)
                    Exit For
                End If
            Next
            ' Trigger evaluates the found Action formula, which runs the add-on with /CMD=1. It
            ' happens only when triggerFormula is set and a matching row was found.
            If triggerFormula And Not vsoCell Is Nothing Then vsoCell.Trigger()
        Catch exCOM As COMException
            LogException(exCOM)
            DisplayException(sourceShape.Application, exCOM)
        Catch exGeneric As Exception
            LogException(exGeneric)
            DisplayException(sourceShape.Application, exGeneric)
        End Try
    End Sub

    Friend Sub RemoveHyperlinks(ByVal shpIn As Visio.Shape)

        Dim lngIndex As Integer
        Dim lngCount As Integer
        Dim previousEventsState As Short

        'Added code to turn off events when there is no connection rules
        'This is to stop the Update ShapeSheet code being called that executes
        'DropALine.  This is because the hyperlinks need updating but their is no connection rules
        'to check.
        previousEventsState = shpIn.Application.EventsEnabled
        ' Writing 0 switches events off. The saved value is restored in a separate Try after the
        ' error handlers, so restoration happens even when deleting fails.
        shpIn.Application.EventsEnabled = 0

        Try
            ' Deletion walks from the highest index down so that removing an item does not shift
            ' the items still to delete; with 3 links it deletes positions 2, 1 and 0.
            lngCount = shpIn.Hyperlinks.Count

            If lngCount > 0 Then
                For lngIndex = lngCount To 1 Step -1
                    'Zero Based offset
                    shpIn.Hyperlinks.Item(lngIndex - 1).Delete()
                Next
            End If
        Catch ex As COMException
            LogException(ex)
            DisplayException(shpIn.Application, ex)
        Catch ex As Exception
            LogException(ex)
            DisplayException(shpIn.Application, ex)
        End Try

        Try
            ' A failure while restoring the event state is rethrown to the caller, unlike errors
            ' during deletion, which are only logged.
            shpIn.Application.EventsEnabled = previousEventsState
        Catch
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Creates or updates one hyperlink on fromShape. It is either an internal link to toShape's
    ''' page and shape, or, when toShape is Nothing, an external address; events are off throughout
    ''' and restored at cleanup.
    ''' </summary>
    Friend Sub AddHyperlink(ByVal fromShape As Visio.IVShape, ByVal toShape As Visio.IVShape _
                            , ByVal name As String, ByVal description As String, ByVal address As String _
                            , ByVal newFormula As String)

        Dim newLink As Visio.Hyperlink = Nothing
        Dim currentLink As Visio.Hyperlink = Nothing
        Dim strPage As String
        Dim previousEventsState As Short

        previousEventsState = fromShape.Application.EventsEnabled
        fromShape.Application.EventsEnabled = 0

        Try

            'Find any existing hyperlink with a name matching Name
            If name.Length > 0 Then
                ' Names are compared case-sensitively. Only a non-empty name triggers the search,
                ' so an empty name always adds a new hyperlink row.
                For Each currentLink In fromShape.Hyperlinks
                    If currentLink.Name = name Then
                        newLink = currentLink
                        Exit For
                    End If
                Next
            End If

            If newLink Is Nothing Then
                newLink = fromShape.Hyperlinks.Add()
            End If

            ' Name and Description are written only when non-empty and different from the current
            ' value, so an update with the same text leaves the link as it is.
            If name.Length > 0 And newLink.Name <> name Then
                newLink.Name = name
            End If

            If description.Length > 0 And newLink.Description <> description Then
                newLink.Description = description
            End If

            If toShape IsNot Nothing Then
                'Set the address and subaddress values
                'The address is blank, so we're using an internal hyperlink.
                strPage = toShape.ContainingPage.Name

                ' Because "/" is used here between the page and shape names, any "/" inside the
                ' shape name is doubled. A shape "A/B" on page "P1" gives SubAddress "P1/A//B".
                newLink.SubAddress = strPage & "/" & Replace(toShape.Name, "/", "//")

                If description.Length = 0 Then
                    'Set the description the same as the SubAddress
                    'OR should it be the name of the page???????
                    'Cannot decide so leave as the Shape Text.
                    'Reason: A Hyperlink description is used as a tooltip when a user rolls over a Hyperlink
                    newLink.Description = strPage & "/" & toShape.Name 'This is the same as the sub address just without encoding
                End If
            Else
                If address.Length > 0 Then
                    ' An address without ":" is written as a formula into
                    ' Hyperlink.<name>.Address, so it must be formula text such as a quoted string
                    ' or a cell reference. An address containing ":" is assigned to the Address
                    ' property as plain text.
                    If InStr(address, ":") = 0 Then
                        fromShape.Cells("Hyperlink." & newLink.Name & ".Address").FormulaU = "=" & address
                    Else
                        newLink.Address = address
                    End If
                    ' newFormula is converted to Short for NewWindow, so it must be numeric text.
                    ' It is applied only in the external branch and only when address is
                    ' non-empty.
                    If newFormula.Length > 0 Then newLink.NewWindow = CType(newFormula, Short)
                End If
            End If

        Catch ex As COMException
            LogException(ex)
            DisplayException(fromShape.Application, ex)
            GoTo cleanup
        Catch ex As Exception
            LogException(ex)
            DisplayException(fromShape.Application, ex)
            GoTo cleanup
        End Try
cleanup:
        Try
            ' Both the normal path and the error path reach this restore; a failure here is
            ' rethrown to the caller.
            fromShape.Application.EventsEnabled = previousEventsState
        Catch
            Throw
        End Try

    End Sub

    'Adds a shape to a layer - creates a layer if it doesn't exist
    Friend Sub AddShapeToLayer(ByVal sourceShape As Visio.Shape, ByVal targetLayer As String, ByVal removeExisting As Boolean _
                                , ByVal layerColour As String)

        Dim bExists As Boolean
        Dim i As Short
        Dim vsoLayer As Visio.Layer = Nothing
        Dim vsoPage As Visio.Page = Nothing

        Try
            ' A Nothing shape returns before any page or layer is touched.
            If sourceShape Is Nothing Then Exit Sub
            vsoPage = sourceShape.ContainingPage
            ' Layer names are matched case-sensitively. The first match becomes vsoLayer and stops
            ' the search.
            For Each vsoLayer In vsoPage.Layers
                If vsoLayer.Name = targetLayer Then
                    bExists = True
                    Exit For
                End If
            Next
            'Add the layer if it doesn't exist
            If Not bExists Then
                ' A new layer gets the colour formula only when layerColour is non-empty; an
                ' existing layer keeps its colour.
                vsoLayer = vsoPage.Layers.Add(targetLayer)
                If layerColour.Length > 0 Then vsoLayer.CellsC(Visio.VisCellIndices.visLayerColor).FormulaU = "=" & layerColour
            End If
            bExists = False
            ' Walks the shape's layers from LayerCount down to 1, so removals do not shift the
            ' indices still to visit.
            For i = sourceShape.LayerCount To 1 Step -1
                ' Equals here is Object.Equals on the two layer references. A match marks the
                ' shape as already on the target layer.
                If Equals(sourceShape.Layer(i), vsoLayer) Then
                    bExists = True
                Else
                    ' With removeExisting, the shape is removed from every other layer it belongs
                    ' to, looked up on the page by that layer's name.
                    If removeExisting = True Then vsoPage.Layers(sourceShape.Layer(i).Name).Remove(sourceShape, 0)
                End If
            Next

            ' The shape is added to the target layer only if it was not already on it, so repeated
            ' calls never add it twice.
            If bExists = False Then vsoLayer.Add(sourceShape, 0)

        Catch ex As COMException
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
        Catch ex As Exception
            LogException(ex)
            DisplayException(sourceShape.Application, ex)
        End Try

    End Sub

End Class
