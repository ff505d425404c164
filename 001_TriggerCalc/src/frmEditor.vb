' A formula editor form for fields of one record type (contact, company or group), whose text box
' is highlighted by its own control. Picking an entry in the field, function or operator list puts
' text at the caret: a bracketed field name, a function's argument template, or the operator
' itself. Cut, copy and paste from the menus, the pop-up menu and the toolbar all go through
' shared routines, and each of them updates which commands are enabled. Clicking inside red or
' fuchsia text selects the whole token. The window's size and position are read from the current
' user's registry on load and written back after the form closes.
Option Strict Off
Option Explicit On

Imports System
Imports Act
Imports Act.Framework
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports Act.Framework.Contacts
Imports Act.Framework.Companies
Imports Act.Framework.Groups

''' <summary>
''' The constructor must be given the field type; the list of fields and the casts in
''' CboACTFields_SelectedIndexChanged both depend on it.
''' </summary>
Public Class frmEditor

	''' <summary>
	''' Chooses which descriptor type the field list holds and which branch inserts the selected
	''' field.
	''' </summary>
	Dim m_FieldType As FieldType
	
    ''' <summary>
    ''' One row for each function, 61 in all (indices 0 to 60): column 0 is the short name and
    ''' column 1 is the argument template. LoadFunctions fills every row, so adding a function means
    ''' raising the first bound here.
    ''' </summary>
    Dim sFunctions(60, 1) As Object
    ''' <summary>
    ''' Seventeen operator strings (indices 0 to 16), filled by LoadOperators.
    ''' </summary>
    Dim sOperators(16) As Object
    ''' <summary>
    ''' Characters that end a token when a block is selected: space, opening parenthesis, semicolon
    ''' (the argument separator in the templates), closing parenthesis, apostrophe (the comment mark
    ''' inserted by CommentOperation), carriage return and line feed.
    ''' </summary>
    Dim sStoppers As String = " (;)" & Chr(39) & Chr(13) & Chr(10)

    ''' <summary>
    ''' Stores the field type before Load runs, because Load hands it to the field list.
    ''' </summary>
    Public Sub New(ByVal TypeOfField As FieldType)
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        'Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        m_FieldType = TypeOfField
    End Sub

#Region " Code to Initialize the Editor "

    ''' <summary>
    ''' The field type is given to the field list before Populate is called, and the lists are
    ''' filled before the highlighter is refreshed.
    ''' </summary>
    Private Sub frmEditor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Typ des Fensters festlegen....'
        CboACTFields.TypeOfField = m_FieldType

        'Populate Combo Box with ACT fields...
        CboACTFields.Populate(ACTAPP)

        'Populate Combo Boxes
        Populate_cboOperators()
        Populate_cboFunctions()

        'begin highlighter
        rtbSyntax.HighlightRefresh()

        'Retrieve the size of the editor.
        Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\Editor")

        ' CreateSubKey creates the key if it does not exist, so on first use every GetValue
        ' returns its default: 690 x 390 at 300,300. Because Option Strict is Off, the returned
        ' Objects are converted to Integer without a cast.
        Me.Width = Key.GetValue("Width", 690)
        Me.Height = Key.GetValue("Height", 390)
        Me.Top = Key.GetValue("Top", 300)
        Me.Left = Key.GetValue("Left", 300)
        Key.Close()

        ' Only the Pro version can use the function list; mnuInsertList_Click also checks Enabled,
        ' so the menu cannot open it when it is disabled.
        cboFunctions.Enabled = (Version = VersionType.Pro)

    End Sub


    ''' <summary>
    ''' Called once from Load. It fills the array and then adds the operators in array order, so the
    ''' list order follows LoadOperators.
    ''' </summary>
    Private Sub Populate_cboOperators()
        Dim i As Integer

        LoadOperators() 'Load Operators

        'Loop through array and add the Operators to the combobox
        For i = 0 To sOperators.GetUpperBound(0)
            cboOperators.Items.Add(sOperators(i))
        Next

    End Sub

    ''' <summary>
    ''' Each row is wrapped in a clsFunctions object. DisplayMember makes the list show each
    ''' object's DisplayName, while cboFunctions_SelectedIndexChanged inserts its
    ''' FunctionDescription.
    ''' </summary>
    Private Sub Populate_cboFunctions()
        Dim ClassFunction As clsFunctions
        Dim i As Integer

        LoadFunctions() 'load functions

        'Loop through array of Functions, add the Functions into combobox
        For i = 0 To sFunctions.GetUpperBound(0)
            ClassFunction = New clsFunctions(CStr(sFunctions(i, 0)), CStr(sFunctions(i, 1)))
            cboFunctions.Items.Add(ClassFunction)
        Next

        cboFunctions.DisplayMember = "DisplayName"

    End Sub

#End Region


#Region " Code for the Tool Bar "

    ''' <summary>
    ''' Dispatches on the button's Tag string; a button with any other tag does nothing. Buttons 0,
    ''' 1 and 2 are the cut, copy and paste buttons enabled by UpdateCutCopy and EnablePaste.
    ''' </summary>
    Private Sub ToolBar1_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar1.ButtonClick
        Select Case e.Button.Tag
            Case "Cut"
                CutOperation()
            Case "Copy"
                CopyOperation()
            Case "Paste"
                PasteOperation()
            Case "Comments"
                CommentOperation()
        End Select

    End Sub


    ''' <summary>
    ''' Copies the selection to the clipboard, then deletes it. The selection is empty afterwards,
    ''' so UpdateCutCopy disables cut and copy, while paste becomes enabled.
    ''' </summary>
    Private Sub CutOperation()
        Clipboard.SetDataObject(rtbSyntax.SelectedText)
        rtbSyntax.SelectedText = ""

        EnablePaste()
        UpdateCutCopy()
    End Sub

    Private Sub CopyOperation()
        Clipboard.SetDataObject(rtbSyntax.SelectedText)
        EnablePaste()
        UpdateCutCopy()
    End Sub

    ''' <summary>
    ''' Only text is pasted, and it replaces the current selection; if the clipboard holds no text
    ''' the editor is left as it was.
    ''' </summary>
    Private Sub PasteOperation()
        Dim iData As IDataObject
        Dim textToPaste As String = ""
        'Get Data from the clipboard.
        iData = Clipboard.GetDataObject
        'Verifies that the data in the clipboard is Text
        If iData.GetDataPresent(DataFormats.StringFormat) Then
            rtbSyntax.SelectedText = CStr(iData.GetData(DataFormats.StringFormat))
        End If
        UpdateCutCopy()
    End Sub

    ''' <summary>
    ''' Replaces the selection with a placeholder that starts with an apostrophe, which is one of
    ''' the stopper characters.
    ''' </summary>
    Private Sub CommentOperation()
        rtbSyntax.SelectedText = "' Comment"
    End Sub

#End Region


#Region " Code for the Menu "

    ''' <summary>
    ''' Nothing in this form disables paste again once it has been enabled, so paste stays enabled
    ''' after the first cut or copy.
    ''' </summary>
    Private Sub EnablePaste()
        mnuPaste.Enabled = True
        mnuPopPaste.Enabled = True
        ToolBar1.Buttons(2).Enabled = True
    End Sub
    
    ''' <summary>
    ''' Keeps the two menus' cut/copy items and the first two toolbar buttons in step with whether
    ''' any text is selected.
    ''' </summary>
    Private Sub UpdateCutCopy()
        'If there is a selected text enable cut and copy
        Dim IsSelected As Boolean = True

        If rtbSyntax.SelectedText = "" Then IsSelected = False
        mnuCut.Enabled = IsSelected
        mnuCopy.Enabled = IsSelected
        mnuPopCut.Enabled = IsSelected
        mnuPopCopy.Enabled = IsSelected
        ToolBar1.Buttons(0).Enabled = IsSelected
        ToolBar1.Buttons(1).Enabled = IsSelected
    End Sub
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub mnuCut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCut.Click, mnuPopCut.Click
        CutOperation()
    End Sub

    Private Sub mnuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopy.Click, mnuPopCopy.Click
        CopyOperation()
    End Sub

    Private Sub mnuPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPaste.Click, mnuPopPaste.Click
        PasteOperation()
    End Sub

    Private Sub mnuInsertComment_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsertComment.Click
        CommentOperation()
    End Sub

    ''' <summary>
    ''' Opens the list of fields, functions or operators, whose choice is inserted as when it is
    ''' picked there; a disabled list (functions in the Regular version) opens nothing.
    ''' </summary>
    Private Sub mnuInsertList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsertField.Click, mnuInsertFunction.Click, mnuInsertOperator.Click
        ' Picks the list from whichever menu item raised the event; any sender that is neither the
        ' field item nor the function item gets the operator list.
        Dim List As ComboBox = If(sender Is mnuInsertField, CboACTFields, If(sender Is mnuInsertFunction, cboFunctions, cboOperators))
        If List.Enabled Then
            List.Focus()
            List.DroppedDown = True
        End If
    End Sub

#End Region

#Region " CboActfields Code "

    ''' <summary>
    ''' The selected item is cast to the descriptor type that matches m_FieldType, and its name
    ''' replaces the current selection.
    ''' </summary>
    Private Sub CboACTFields_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CboACTFields.SelectedIndexChanged


        'Jetzt, da wir über die ganzen Felder verfügen müssen wir unterscheiden, ob ein Kontakt, Firma oder eine Gruppe ausgewählt
        'wurde...

        Select Case m_FieldType
            Case FieldType.Contact

                Dim ContactFieldDescriptor As ContactFieldDescriptor

                ContactFieldDescriptor = CType(CboACTFields.Items(CboACTFields.SelectedIndex), ContactFieldDescriptor)
                ' Field names are inserted in brackets, which SelectFieldBlock uses to select them
                ' whole.
                rtbSyntax.SelectedText = "[" & ContactFieldDescriptor.Name & "]"

            Case FieldType.Company

                Dim CompanyFieldDescriptor As CompanyFieldDescriptor

                ' Same bracketed insertion as for contacts, with company descriptors.
                CompanyFieldDescriptor = CType(CboACTFields.Items(CboACTFields.SelectedIndex), CompanyFieldDescriptor)
                rtbSyntax.SelectedText = "[" & CompanyFieldDescriptor.Name & "]"

            Case FieldType.Group

                Dim GroupFieldDescriptor As GroupFieldDescriptor

                ' Same bracketed insertion as for contacts, with group descriptors.
                GroupFieldDescriptor = CType(CboACTFields.Items(CboACTFields.SelectedIndex), GroupFieldDescriptor)
                rtbSyntax.SelectedText = "[" & GroupFieldDescriptor.Name & "]"

        End Select

    End Sub

#End Region

#Region " cboFunction Code "

    Private Sub cboFunctions_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboFunctions.SelectedIndexChanged

        Dim SelectedFunction As clsFunctions

        ' Option Strict Off lets the Object returned by Items be assigned to clsFunctions without
        ' a cast. The template, not the short name, is what gets inserted.
        SelectedFunction = cboFunctions.Items(cboFunctions.SelectedIndex)
        rtbSyntax.SelectedText = SelectedFunction.FunctionDescription

    End Sub

#End Region

#Region " cboOperators Code "

    Private Sub cboOperators_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboOperators.SelectedIndexChanged

        ' The operator is inserted exactly as listed, with no spaces added around it.
        rtbSyntax.SelectedText = CType(cboOperators.Items(cboOperators.SelectedIndex), String)

    End Sub

#End Region

#Region " Data for Functions and Ooperators "

    ''' <summary>
    ''' Fills every row from 0 to 60. Placeholders are written in angle brackets and arguments are
    ''' separated by semicolons, so SelectBlock stops at each argument.
    ''' </summary>
    Private Sub LoadFunctions()

        sFunctions(0, 0) = "Now()"
        sFunctions(0, 1) = "Now()"
        sFunctions(1, 0) = "Time()"
        sFunctions(1, 1) = "Time()"
        sFunctions(2, 0) = "Day()"
        sFunctions(2, 1) = "Day(<date>)"
        sFunctions(3, 0) = "Weekday()"
        sFunctions(3, 1) = "Weekday(<date>)"
        sFunctions(4, 0) = "Weekdayname()"
        sFunctions(4, 1) = "Weekdayname(<date>)"
        sFunctions(5, 0) = "Month()"
        sFunctions(5, 1) = "Month(<date>)"
        sFunctions(6, 0) = "Monthname()"
        sFunctions(6, 1) = "Monthname(<date>)"
        sFunctions(7, 0) = "Year()"
        sFunctions(7, 1) = "Year(<date>)"
        sFunctions(8, 0) = "Hour()"
        sFunctions(8, 1) = "Hour(<time>)"
        sFunctions(9, 0) = "Minute()"
        sFunctions(9, 1) = "Minute(<time>)"
        sFunctions(10, 0) = "Second()"
        sFunctions(10, 1) = "Second(<time>)"
        sFunctions(11, 0) = "Ucase()"
        sFunctions(11, 1) = "Ucase(<string>)"
        sFunctions(12, 0) = "Lcase()"
        sFunctions(12, 1) = "Lcase(<string>)"
        sFunctions(13, 0) = "Trim()"
        sFunctions(13, 1) = "Trim(<string>)"
        sFunctions(14, 0) = "Ltrim()"
        sFunctions(14, 1) = "LTrim(<string>)"
        sFunctions(15, 0) = "Rtrim()"
        sFunctions(15, 1) = "RTrim(<string>)"
        sFunctions(16, 0) = "Len()"
        sFunctions(16, 1) = "Len(<string>)"
        sFunctions(17, 0) = "Space()"
        sFunctions(17, 1) = "Space(<#_of_spaces>)"
        sFunctions(18, 0) = "Val()"
        sFunctions(18, 1) = "Val(<string>)"
        sFunctions(19, 0) = "Abs()"
        sFunctions(19, 1) = "Abs(<number>)"
        sFunctions(20, 0) = "Sign()"
        sFunctions(20, 1) = "Sign(<number>)"
        sFunctions(21, 0) = "Sqrt()"
        sFunctions(21, 1) = "Sqrt(<number>)"
        sFunctions(22, 0) = "Int()"
        sFunctions(22, 1) = "Int(<number>)"
        sFunctions(23, 0) = "If()"
        sFunctions(23, 1) = "If(<logical_test>;<value_if_true>;<value_if_false>)"
        sFunctions(24, 0) = "Min()"
        sFunctions(24, 1) = "Min(<value1>;<value2>;<...>)"
        sFunctions(25, 0) = "MinC()"
        sFunctions(25, 1) = "MinC(<value1>;<value2>;<...>)"
        sFunctions(26, 0) = "Max()"
        sFunctions(26, 1) = "Max(<value1>;<value2>;<...>)"
        sFunctions(27, 0) = "MaxC()"
        sFunctions(27, 1) = "MaxC(<value1>;<value2>;<...>)"
        sFunctions(28, 0) = "Count()"
        sFunctions(28, 1) = "Count(<value1>;<value2>;<...>)"
        sFunctions(29, 0) = "CountC()"
        sFunctions(29, 1) = "CountC(<value1>;<value2>;<...>)"
        sFunctions(30, 0) = "CountBlank()"
        sFunctions(30, 1) = "CountBlank(<value1>;<value2>;<...>)"
        sFunctions(31, 0) = "CountIf()"
        sFunctions(31, 1) = "CountIf(<logical_test>;<value1>;<value2>;<...>)"
        sFunctions(32, 0) = "Avg()"
        sFunctions(32, 1) = "Avg(<value1>;<value2>;<...>)"
        sFunctions(33, 0) = "Large()"
        sFunctions(33, 1) = "Large(<k>;<value1>;<value2>;<...>)"
        sFunctions(34, 0) = "Small()"
        sFunctions(34, 1) = "Small(<k>;<value1>;<value2>;<...>)"
        sFunctions(35, 0) = "Cos()"
        sFunctions(35, 1) = "Cos(<number>)"
        sFunctions(36, 0) = "Sin()"
        sFunctions(36, 1) = "Sin(<number>)"
        sFunctions(37, 0) = "Tan()"
        sFunctions(37, 1) = "Tan(<number>)"
        sFunctions(38, 0) = "Exp()"
        sFunctions(38, 1) = "Exp(<number>)"
        sFunctions(39, 0) = "Atan()"
        sFunctions(39, 1) = "Atan(<number>)"
        sFunctions(40, 0) = "Log()"
        sFunctions(40, 1) = "Log(<number>)"
        sFunctions(41, 0) = "Left()"
        sFunctions(41, 1) = "Left(<value>;<#_of_chars>)"
        sFunctions(42, 0) = "Right()"
        sFunctions(42, 1) = "Right(<value>;<#_of_chars>)"
        sFunctions(43, 0) = "Mid()"
        sFunctions(43, 1) = "Mid(<value>;<start_pos>;<#_of_chars>)"
        sFunctions(44, 0) = "DateDiff()"
        sFunctions(44, 1) = "DateDiff(<interval>;<date1>;<date2>;<{firstdayofweek}>;<{firstweekofyear}>)"
        sFunctions(45, 0) = "DateAdd()"
        sFunctions(45, 1) = "DateAdd(<interval>;<number>;<date>)"
        sFunctions(46, 0) = "DatePart()"
        sFunctions(46, 1) = "DatePart(<interval>;<date>;<{firstdayofweek}>;<{firstweekofyear}>)"
        sFunctions(47, 0) = "Format()"
        sFunctions(47, 1) = "Format(<expression>;<format>)"
        sFunctions(48, 0) = "Fv()"
        sFunctions(48, 1) = "Fv(<rate>;<nper>;<pmt>;<{pv}>;<{type}>)"
        sFunctions(49, 0) = "Ipmt()"
        sFunctions(49, 1) = "Ipmt(<rate>;<per>;<nper>;<{fv}>;<{type}>)"
        sFunctions(50, 0) = "Nper()"
        sFunctions(50, 1) = "Nper(<rate>;<pmt>;<pv>;<{fv}>;<{type}>)"
        sFunctions(51, 0) = "Pmt()"
        sFunctions(51, 1) = "Pmt(<rate>;<nper>;<pv>;<{fv}>;<{type}>)"
        sFunctions(52, 0) = "Pv()"
        sFunctions(52, 1) = "Pv(<rate>;<nper>;<pmt>;<{fv}>;<{type}>)"
        sFunctions(53, 0) = "Rate()"
        sFunctions(53, 1) = "Rate(<nper>;<pmt>;<pv>;<{fv}>;<{type}>;<{guess}>)"
        sFunctions(54, 0) = "String()"
        sFunctions(54, 1) = "String(<string>)"
        sFunctions(55, 0) = "Run()"
        sFunctions(55, 1) = "Run(<FilePath>)"
        sFunctions(56, 0) = "Round()"
        sFunctions(56, 1) = "Round(<value>;<#_of_decimals>)"
        sFunctions(57, 0) = "Age()"
        sFunctions(57, 1) = "Age(<date>)"
        sFunctions(58, 0) = "Mod()"
        sFunctions(58, 1) = "Mod(<value>;<value>)"
        sFunctions(59, 0) = "Replace()"
        sFunctions(59, 1) = "Replace(<value>;<value>;<value>)"
        sFunctions(60, 0) = "ReplaceWord()"
        sFunctions(60, 1) = "ReplaceWord(<value>;<value>;<value>)"

    End Sub


    ''' <summary>
    ''' Fills indices 0 to 16 exactly, which matches the declared bound of sOperators.
    ''' </summary>
    Private Sub LoadOperators()
        sOperators(0) = "+"
        sOperators(1) = "-"
        sOperators(2) = "*"
        sOperators(3) = "/"
        sOperators(4) = ">"
        sOperators(5) = "<"
        sOperators(6) = ">="
        sOperators(7) = "<="
        sOperators(8) = "="
        sOperators(9) = "<>"
        sOperators(10) = "NOT"
        sOperators(11) = "AND"
        sOperators(12) = "OR"
        sOperators(13) = "XOR"
        sOperators(14) = "EQV"
        sOperators(15) = "IMP"
        sOperators(16) = "&"

    End Sub

#End Region


#Region " Handles the 'x' on the editor. Asks the user if they want to keep the changes... "

    ''' <summary>
    ''' Yes sets DialogResult to OK so the caller can keep the text, No lets the form close without
    ''' setting it, and Cancel stops the close, so the Closed handler does not run.
    ''' </summary>
    Private Sub frmEditor_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        'Asks the user if they want to keep changes...

        Select Case MessageBox.Show("Do you want to keep your changes?", cAppName, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            Case DialogResult.Yes
                Me.DialogResult = DialogResult.OK
            Case DialogResult.Cancel
                e.Cancel = True
        End Select

    End Sub


#End Region


#Region " Select Field"

    ''' <summary>
    ''' Compares the colour at the selection as strings. Red text selects a plain token, fuchsia
    ''' text selects a field name together with its brackets, and any other colour leaves the
    ''' selection unchanged.
    ''' </summary>
    Private Sub SelectColouredBlock()
        Select Case rtbSyntax.SelectionColor.ToString
            Case System.Drawing.Color.Red.ToString
                Me.SelectBlock(sStoppers)
            Case System.Drawing.Color.Fuchsia.ToString
                Me.SelectFieldBlock(sStoppers)
        End Select
    End Sub

    ''' <summary>
    ''' Scans backwards from the caret to the nearest stopper; the block starts just after it, or at
    ''' 0 if none is found. It then scans forwards from the character at the caret; the block ends
    ''' just before the next stopper, or at the last character. Example: in "Len(abc;x)" with the
    ''' caret at 5, the backward scan finds "(" at 3, so the start is 4, and the forward scan finds
    ''' ";" at 7, so the end is 6, which selects "abc".
    ''' </summary>
    Private Sub SelectBlock(ByVal Stoppers As String)
        'Markieren der Fieldnamen in eckigen Klammern wie aus ACT üblich '
        Dim I As Integer
        Dim blockend As Integer
        Dim CursorPos As Integer = rtbSyntax.SelectionStart
        Dim sChar As String
        Dim blockstart As Integer
        Dim sTempString As String = rtbSyntax.Text

        blockstart = 0

        blockend = sTempString.Length - 1

        I = CursorPos
        If I <> 0 Then
            Do
                I = I - 1
                sChar = sTempString.Substring(I, 1)

                If InStr(Stoppers, sChar, CompareMethod.Text) > 0 Then
                    blockstart = I + 1
                    Exit Do
                End If
            Loop While I <> 0
        End If
        '
        ' Nun das Blockende suchen
        '
        I = CursorPos - 1
        ' When the caret is at the end of the text this test fails and the block runs to the last
        ' character. With empty text, blockend is -1 and the selection length is 0.
        If I < sTempString.Length - 1 Then
            Do
                I = I + 1
                sChar = sTempString.Substring(I, 1)

                If InStr(Stoppers, sChar, CompareMethod.Text) > 0 Then
                    blockend = I - 1
                    Exit Do
                End If
            Loop While I <> sTempString.Length - 1
        End If

        rtbSyntax.SelectionStart = blockstart
        rtbSyntax.SelectionLength = blockend - blockstart + 1

    End Sub

    ''' <summary>
    ''' Works like SelectBlock, but the brackets are tested before the stoppers. Meeting "]" while
    ''' scanning backwards means the caret is after a closed field, so the block starts at the
    ''' caret; meeting "[" includes that bracket. Scanning forwards, "]" is included in the block.
    ''' Example: in "x+[Name]" with the caret at 4, the backward scan finds "[" at 2 and the forward
    ''' scan finds "]" at 7, which selects "[Name]" (start 2, length 6).
    ''' </summary>
    Private Sub SelectFieldBlock(ByVal Stoppers As String)
        Dim I As Integer
        Dim blockend As Integer
        Dim CursorPos As Integer = rtbSyntax.SelectionStart
        Dim sChar As String
        Dim blockstart As Integer
        Dim sTempString As String = rtbSyntax.Text

        blockstart = 0

        blockend = sTempString.Length - 1

        I = CursorPos
        If I <> 0 Then
            Do
                I = I - 1
                sChar = sTempString.Substring(I, 1)

                If sChar = "]" Then
                    blockstart = CursorPos
                    Exit Do
                ElseIf sChar = "[" Then
                    blockstart = I
                    Exit Do
                ElseIf InStr(Stoppers, sChar, CompareMethod.Text) > 0 Then
                    blockstart = I + 1
                    Exit Do
                End If

            Loop While I <> 0
        End If

        '
        ' Nun das Blockende suchen
        '
        I = CursorPos - 1
        If I < sTempString.Length - 1 Then
            Do
                I = I + 1
                sChar = sTempString.Substring(I, 1)

                If sChar = "]" Then
                    blockend = I
                    Exit Do

                ElseIf InStr(Stoppers, sChar, CompareMethod.Text) > 0 Then
                    blockend = I - 1
                    Exit Do
                End If

            Loop While I <> sTempString.Length - 1
        End If
        rtbSyntax.SelectionStart = blockstart
        rtbSyntax.SelectionLength = blockend - blockstart + 1

    End Sub

    ''' <summary>
    ''' A click inside highlighted text selects the whole token.
    ''' </summary>
    Private Sub rtbSyntax_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles rtbSyntax.Click
        SelectColouredBlock()
    End Sub

    Private Sub rtbSyntax_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles rtbSyntax.KeyDown
    End Sub

    ' KeyDown comes before the key moves the selection; KeyUp sees the new one.
    Private Sub rtbSyntax_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles rtbSyntax.KeyUp
        UpdateCutCopy()
    End Sub

    ''' <summary>
    ''' Also selects the token on mouse release, then updates cut and copy, so the commands reflect
    ''' the selection that was just made.
    ''' </summary>
    Private Sub rtbSyntax_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles rtbSyntax.MouseUp
        SelectColouredBlock()
        UpdateCutCopy()
    End Sub


#End Region

#Region " Saves Format in Registry "

    ''' <summary>
    ''' Runs only when the close went ahead, whichever of Yes or No was chosen. It writes the bounds
    ''' to the same key that Load reads.
    ''' </summary>
    Private Sub frmEditor_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed

        'Save the size to the registry
        Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\Editor")

        Key.SetValue("Width", Me.Width)
        Key.SetValue("Height", Me.Height)
        Key.SetValue("Top", Me.Top)
        Key.SetValue("Left", Me.Left)
        Key.Close()
    End Sub

#End Region

End Class
