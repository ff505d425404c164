Imports System.IO
Imports System.Reflection
Imports System.Drawing
Imports System.Windows.Forms
Imports Xunit
Imports TriggerCalc
Imports Fenmelix.Act.Controls

''' <summary>Calculations and triggers made, edited and deleted from the TriggerCalc window's
''' menus through the wizards, the formula editor and the delete dialog.</summary>
Public Class WizardTests

    ''' <summary>
    ''' Joins each item's display text with single spaces, so an empty list gives "" and a list
    ''' holding only Total gives "Total"; the delete test compares these strings before and after a
    ''' deletion.
    ''' </summary>
    Private Shared Function Listed(ByVal List As ComboBox) As String
        Return String.Join(" ", List.Items.Cast(Of Object).Select(AddressOf List.GetItemText))
    End Function

    ''' <summary>
    ''' Reads one key from an ini file in the session's data folder, with "" as the default, so a
    ''' key that was never written, such as Calc2, compares equal to "".
    ''' </summary>
    Private Shared Function Ini(ByVal s As HostSession, ByVal Name As String, ByVal Section As String, ByVal Key As String) As String
        Return New IniReader(Path.Combine(s.DataPath, Name)).GetKeyValue(Section, Key, "")
    End Function

    ' Calculation wizard: names a new contact calculation, picks its target, goes to the formula.
    Private Shared Sub ToFormula(ByVal w As frmWizardCalc, ByVal Name As String, ByVal Target As String)
        ' The first Next leaves the name page and the second leaves the target page, which reaches
        ' the formula page; callers set any append options before calling.
        w.txtCalc.Text = Name
        w.btnNext.PerformClick()
        HostSession.Pick(w.CboTargetField, Target)
        w.btnNext.PerformClick()
    End Sub

    ' Trigger wizard: moves the calculations Names, checked, to the top of the list in that order.
    Private Shared Sub Order(ByVal w As frmWizardTrigger, ByVal ParamArray Names() As String)
        ' Names are taken last to first so that each one moved to the top pushes the earlier moves
        ' down. For example, Order(w, "C", "A") moves A up first and then C above it, giving C A
        ' B.
        For Each sName As String In Names.Reverse()
            w.clbCalcs.SelectedItem = sName
            ' Items.Count clicks on Up are at least as many as any item needs to climb to index 0,
            ' wherever it starts.
            For i As Integer = 1 To w.clbCalcs.Items.Count
                w.btnUp.PerformClick()
            Next
            ' Index 0 is the item just moved, so each named calculation ends up checked. An item
            ' checked earlier stays checked as it slides down.
            w.clbCalcs.SetItemChecked(0, True)
        Next
    End Sub

    <Fact>
    Public Sub NewCalculationWrittenInTheEditorSavesACalThatEditReadsBack()
        Using s As New HostSession
            Module1.Version = Module1.VersionType.Pro
            Dim Read As New List(Of Object)
            ' Each OnNext handler is registered before the menu click that shows its window, so it
            ' runs when that window opens.
            s.InTriggerCalc(Sub(m)
                HostSession.OnNext(Of frmWizardCalc)(Sub(w)
                    w.rbAppend.Checked = True
                    w.txtAppend.Text = "/"
                    ToFormula(w, "Label", "Company")
                    HostSession.OnNext(Of frmEditor)(Sub(e)
                        HostSession.Pick(e.CboACTFields, "Quantity")
                        HostSession.Pick(e.cboOperators, "*")
                        HostSession.Pick(e.cboFunctions, "Abs()")
                        ' [Contact.Quantity]*Abs(<number>): the field copied over <number>, then cut with *.
                        e.rtbSyntax.Select(0, 18)
                        e.mnuCopy.PerformClick()
                        ' In "[Contact.Quantity]*Abs(<number>)" the field spans 0 to 17, "*" is at
                        ' 18 and "Abs(" at 19 to 22, so 23 with length 8 covers "<number>". The
                        ' paste gives "[Contact.Quantity]*Abs([Contact.Quantity])", and cutting
                        ' the first 19 characters leaves "Abs([Contact.Quantity])".
                        e.rtbSyntax.Select(23, 8)
                        e.mnuPaste.PerformClick()
                        e.rtbSyntax.Select(0, 19)
                        e.mnuCut.PerformClick()
                        ' Abs([Contact.Quantity]): the field selected with the mouse, copied, pasted at the end.
                        e.rtbSyntax.Select(4, 18)
                        ' OnMouseUp is protected, so it is invoked through reflection to run the
                        ' editor's mouse-up handling on the selection that was just made.
                        GetType(Control).GetMethod("OnMouseUp", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(e.rtbSyntax, {New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
                        ' If Copy stayed disabled, the clipboard would still hold the earlier cut
                        ' "[Contact.Quantity]*", and the final formula would not match the
                        ' expected text.
                        If e.mnuCopy.Enabled Then e.mnuCopy.PerformClick()
                        e.rtbSyntax.Select(e.rtbSyntax.TextLength, 0)
                        e.mnuPaste.PerformClick()
                        ' Insert field opens the list of fields.
                        e.mnuInsertField.PerformClick()
                        ' Records True when Insert field has opened the field list; closing the
                        ' list afterwards keeps it from staying open while the editor closes.
                        Read.Add(e.CboACTFields.DroppedDown)
                        e.CboACTFields.DroppedDown = False
                        ' Appends "' Comment" to the formula, which appears at the end of the text
                        ' that edit reads back.
                        e.mnuInsertComment.PerformClick()
                        ' The message text is recorded and answered Yes, so the edited formula is
                        ' kept in the wizard rather than dropped.
                        HostSession.OnNextMessage(AddressOf Read.Add, "Yes")
                        e.Close()
                    End Sub)
                    w.btnEditor.PerformClick()
                    HostSession.Activate(w)
                    ' Next on the formula page saves CONT_Label.cal, which the edit wizard below
                    ' loads.
                    w.btnNext.PerformClick()
                End Sub)
                m.mnuNew.PerformClick()
                HostSession.OnNext(Of frmWizardCalc)(Sub(w)
                    HostSession.Pick(w.cboCalc, "Label")
                    w.btnNext.PerformClick()
                    ' One Next after choosing Label is enough for the edit wizard to show the
                    ' saved target, append choice, append text and formula.
                    Read.AddRange({w.CboTargetField.Text, w.rbAppend.Checked, w.txtAppend.Text, w.rtbSyntax.Text})
                    w.Close()
                End Sub)
                m.mnuEdit.PerformClick()
            End Sub)
            Assert.Equal({True, "Do you want to keep your changes?", "Company", True, "/", "Abs([Contact.Quantity])[Contact.Quantity]' Comment"}, Read)
            ' The file name is the CONT_ prefix plus the calculation name. The target is stored as
            ' "Contact.Company", although the wizard shows "Company".
            Assert.Equal("Contact.Company", Ini(s, "CONT_Label.cal", "Calculation", "TargetField"))
        End Using
    End Sub

    <Fact>
    Public Sub NewTriggerSavesItsTargetAndOrderedCalculationsThatEditReadsBack()
        Using s As New HostSession
            ' COMP_D.cal belongs to another record type, so only A, B and C are offered in the
            ' contact trigger's list.
            s.WriteDatabaseFiles("CONT_A.cal", "CONT_B.cal", "CONT_C.cal", "COMP_D.cal")
            Dim Read As New List(Of Object)
            s.InTriggerCalc(Sub(m)
                HostSession.OnNext(Of frmWizardTrigger)(Sub(w)
                    w.txtTrigger.Text = "Totals"
                    w.btnNext.PerformClick()
                    ' With rbAll checked, the Target section's Modify key reads "2".
                    w.rbAll.Checked = True
                    w.btnNext.PerformClick()
                    Order(w, "C", "A")
                    w.btnNext.PerformClick()
                End Sub)
                m.mnuNewT.PerformClick()
                ' After the wizard finishes, the main window's trigger list shows the new trigger
                ' as selected.
                Read.Add(m.cboTriggers.Text)
            End Sub)
            ' A new window selects no trigger; the edited one is chosen in the wizard.
            s.InTriggerCalc(Sub(m)
                HostSession.OnNext(Of frmWizardTrigger)(Sub(w)
                    HostSession.Pick(w.cboTrigger, "Totals")
                    w.btnNext.PerformClick()
                    Read.Add(w.rbAll.Checked)
                    w.btnNext.PerformClick()
                    ' Pairs each item with its checked state, for example "CTrue ATrue BFalse", to
                    ' show the saved order and selection.
                    Read.Add(String.Join(" ", w.clbCalcs.Items.Cast(Of String).Select(Function(c, i) c & w.clbCalcs.GetItemChecked(i))))
                    ' Reordering to A then C before saving writes only the checked calculations,
                    ' in list order, so unchecked B leaves Calc2 unset.
                    Order(w, "A", "C")
                    w.btnNext.PerformClick()
                End Sub)
                m.mnuEditT.PerformClick()
                Read.Add(m.cboTriggers.Text)
            End Sub)
            Assert.Equal({"Totals", True, "CTrue ATrue BFalse", "Totals"}, Read)
            Assert.Equal({"2", "A", "C", ""}, {"Modify", "Calc0", "Calc1", "Calc2"}.Select(Function(k) Ini(s, "CONT_Totals.trg", If(k = "Modify", "Target", "Calculations"), k)))
            ' Saving a trigger also produces an .exe of the same base name in the data folder.
            Assert.True(File.Exists(Path.Combine(s.DataPath, "CONT_Totals.exe")))
        End Using
    End Sub

    ' Tries an empty name, then an existing one refused, then accepted: the messages and pages.
    Private Shared Function TryNames(ByVal w As Form, ByVal Name As TextBox, ByVal Existing As String) As List(Of String)
        Dim Seen As New List(Of String)
        ' Each pair is the name to type and the answer given to the message that follows.
        For Each Try1 As String() In {({"", "OK"}), ({Existing, "No"}), ({Existing, "Yes"})}
            Name.Text = Try1(0)
            HostSession.OnNextMessage(AddressOf Seen.Add, Try1(1))
            ' The wizard is typed only as Form here, so the button and tab control are found by
            ' name.
            HostSession.Find(Of Button)(w, "btnNext").PerformClick()
            ' Seen alternates message text and page name. Only the final Yes to overwriting moves
            ' the wizard on from P1 to P2.
            Seen.Add(HostSession.Find(Of TabControl)(w, "tcWizard").SelectedTab.Name)
        Next
        HostSession.CloseWindow(w)
        Return Seen
    End Function

    <Fact>
    Public Sub WizardsRefuseAnEmptyNameAndAskBeforeOverwriting()
        Using s As New HostSession
            ' These files make "Total" an existing calculation and "Totals" an existing trigger.
            s.WriteDatabaseFiles("CONT_Total.cal", "CONT_Totals.trg")
            Dim Calc As List(Of String) = Nothing, Trigger As List(Of String) = Nothing
            s.InTriggerCalc(Sub(m)
                HostSession.OnNext(Of frmWizardCalc)(Sub(w) Calc = TryNames(w, w.txtCalc, "Total"))
                m.mnuNew.PerformClick()
                HostSession.OnNext(Of frmWizardTrigger)(Sub(w) Trigger = TryNames(w, w.txtTrigger, "Totals"))
                m.mnuNewT.PerformClick()
            End Sub)
            ' The expected messages are compared character for character with the program's text.
            Dim sAsk As String = "A calculation with that name already exists. Do you want to overwrte it?"
            Assert.Equal({"You need to enter a name for your calculation", "P1", sAsk, "P1", sAsk, "P2"}, Calc)
            sAsk = "A calculation trigger with that name already exists. Do you want to overwrite it?"
            Assert.Equal({"You need to enter a name for your calculation trigger", "P1", sAsk, "P1", sAsk, "P2"}, Trigger)
        End Using
    End Sub

    ' The editor colours the formula; a click selects a whole function name or [field] and nothing
    ' in a comment; No drops the changes; it opens again where and as large as it was closed.
    <Fact>
    Public Sub EditorColoursAClickSelectsAWholeNameAndPlaceIsKept()
        Using s As New HostSession
            Dim Seen As New List(Of Object)
            s.InTriggerCalc(Sub(m)
                HostSession.OnNext(Of frmWizardCalc)(Sub(w)
                    ToFormula(w, "Label", "Company")
                    ' The wizard's formula is set before the editor opens, so the editor starts
                    ' with this text.
                    w.rtbSyntax.Text = "Trim([Contact.Name]) ' note"
                    HostSession.OnNext(Of frmEditor)(Sub(e)
                        For Each sAt As String In {"Trim", "Contact", "note"}
                            ' A zero-length selection one character inside each word makes
                            ' SelectionColor report that word's colour: red for a function,
                            ' fuchsia for a field and green for a comment.
                            e.rtbSyntax.Select(e.rtbSyntax.Text.IndexOf(sAt) + 1, 0)
                            Seen.Add(e.rtbSyntax.SelectionColor)
                            ' OnClick is protected and is invoked through reflection. It selects
                            ' "Trim" or the whole "[Contact.Name]" including its brackets, and
                            ' selects nothing inside the comment.
                            GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(e.rtbSyntax, {EventArgs.Empty})
                            Seen.Add(e.rtbSyntax.SelectedText)
                        Next
                        e.mnuInsertComment.PerformClick()
                        ' Inserting a comment changes the text, and answering No afterwards drops
                        ' the change, so the wizard keeps the formula as it was set.
                        e.Bounds = New Rectangle(120, 90, 600, 300)
                        HostSession.OnNextMessage(Nothing, "No")
                        e.Close()
                    End Sub)
                    w.btnEditor.PerformClick()
                    HostSession.OnNext(Of frmEditor)(Sub(e)
                        ' The reopened editor reports the bounds it had when it was last closed.
                        Seen.Add(e.Bounds)
                        HostSession.OnNextMessage(Nothing, "No")
                        e.Close()
                    End Sub)
                    w.btnEditor.PerformClick()
                    Seen.Add(w.rtbSyntax.Text)
                    HostSession.CloseWindow(w)
                End Sub)
                m.mnuNew.PerformClick()
            End Sub)
            Assert.Equal({Color.Red, "Trim", Color.Fuchsia, "[Contact.Name]", Color.Green, "", New Rectangle(120, 90, 600, 300), "Trim([Contact.Name]) ' note"}, Seen)
        End Using
    End Sub

    <Fact>
    Public Sub DeleteListsThisRecordTypesFilesOfThisDatabaseAndRemovesTheChosenOne()
        Using s As New HostSession
            s.WriteDatabaseFiles("CONT_Total.cal", "COMP_Total.cal", "CONT_Total.trg", "COMP_Total.trg")
            ' This calculation is written with another database path, so it is left out of the
            ' delete list for this database.
            s.WriteDataFile("CONT_Other.cal", "DB", "Path", "/other.pad")
            File.WriteAllText(Path.Combine(s.DataPath, "CONT_Total.exe"), "")
            Dim Lists As New List(Of String)
            Dim Remaining As New List(Of String())
            Dim sTriggersLeft As String = Nothing
            ' Each call records the delete list before and after deleting "Total", then takes a
            ' sorted snapshot of the data folder once the dialog has closed.
            Dim Delete = Sub(Menu As MenuItem)
                HostSession.OnNext(Of frmDelete)(Sub(d)
                    Lists.Add(Listed(d.cboItems))
                    HostSession.Pick(d.cboItems, "Total")
                    HostSession.OnNextMessage(Nothing, "Yes")
                    d.btnDelete.PerformClick()
                    Lists.Add(Listed(d.cboItems))
                    HostSession.CloseWindow(d)
                End Sub)
                Menu.PerformClick()
                Remaining.Add(Directory.GetFiles(s.DataPath).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f).ToArray())
            End Sub
            s.InTriggerCalc(Sub(m)
                Delete(m.mnuDelete)
                Delete(m.mnuDeleteT)
                sTriggersLeft = Listed(m.cboTriggers)
            End Sub)
            Assert.Equal({"Total", "", "Total", ""}, Lists)
            ' Deleting the only contact trigger leaves the main window's trigger list empty.
            Assert.Equal("", sTriggersLeft)
            ' A calculation leaves the program of the trigger of the same name; a trigger takes its own.
            Assert.Equal({"COMP_Total.cal", "COMP_Total.trg", "CONT_Other.cal", "CONT_Total.exe", "CONT_Total.trg"}, Remaining(0))
            ' Deleting the trigger removes both CONT_Total.trg and CONT_Total.exe, while the COMP
            ' files and the other database's file remain.
            Assert.Equal({"COMP_Total.cal", "COMP_Total.trg", "CONT_Other.cal"}, Remaining(1))
        End Using
    End Sub

End Class
