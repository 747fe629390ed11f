/*
 * Shows the lease editor and the party editor as awaitable operations, each run by a struct that
 * implements IAsyncStateMachine and is resumed by a Task builder. ShowLeaseEditorAsync fills a
 * LeaseEditorStateMachine and starts it. Its first MoveNext run builds a LeaseEditorContext
 * holding the tenant, a working lease and the input controls, wires the context's handlers and
 * required-field indicators, and awaits a ContentDialog. If the dialog closes through the primary
 * button, the trimmed box values are copied into the working lease, which becomes the task's
 * result; any other outcome gives null. ShowPartyEditorAsync only awaits EditParty and passes its
 * result, or its exception, on to the returned task.
 */
namespace BrileTra.Views;

public sealed partial class BuildingUnitsWindow : 
    global::Microsoft.UI.Xaml.Window
{
    private partial struct LeaseEditorStateMachine : global::System.Runtime.CompilerServices.IAsyncStateMachine
    {
        /// <summary>
        /// Runs once on the first call and again after the dialog completes. The first run builds
        /// the whole dialog and may return early while ShowAsync is pending. The second run skips
        /// the building and continues at the shared GetResult step, so the code after the if/else
        /// runs exactly once in either path.
        /// </summary>
        void global::System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
        {
            // state is the resume state: 0 means the dialog await has completed and execution
            // resumes after it; any other value means a first run that builds the dialog.
            int num = this.state;
            // The window is read into a local once, and every T, brush and layout call below goes
            // through it.
            global::BrileTra.Views.BuildingUnitsWindow buildingUnitsWindow = this.window;
            global::BrileTra.Models.BuildingUnitLeaseRecord? result;
            try
            {
                global::System.Runtime.CompilerServices.TaskAwaiter<global::Microsoft.UI.Xaml.Controls.ContentDialogResult> awaiter;
                if (num != 0)
                {
                    // The context object owns the lease and all of the boxes. Its methods are the
                    // event handlers wired below, so the handlers and this method work on the same
                    // instance even though the struct itself may be copied by the builder.
                    this.context = new global::BrileTra.Views.BuildingUnitsWindow.LeaseEditorContext();
                    global::BrileTra.Views.BuildingUnitsWindow.LeaseEditorContext ma = this.context;
                    ma.window = this.window;
                    ma.tenant = this.tenant;
                    // A new lease starts with UnitID and TenantPartyID taken from the tenant and
                    // today as the start date. An existing lease goes through CloneLease, and the
                    // box values are written only into context.lease, never into source.
                    this.context.lease = this.source == null
                        ? new global::BrileTra.Models.BuildingUnitLeaseRecord
                        {
                            // UnitID and TenantPartyID are read from the tenant record, so the
                            // tenant passed to ShowLeaseEditorAsync must not be null on this
                            // branch.
                            UnitID = this.context.tenant.UnitID,
                            TenantPartyID = this.context.tenant.ID,
                            StartDate = global::System.DateTime.Today,
                        }
                        : global::BrileTra.Views.BuildingUnitsWindow.CloneLease(this.source);
                    // Each input is seeded from the working lease, so an edited lease opens with
                    // its stored values and a new one opens with the defaults set just above.
                    this.context.contractNumberBox = new global::Microsoft.UI.Xaml.Controls.TextBox
                    {
                        Header = buildingUnitsWindow.T("Број на договор за закуп", "Lease agreement number"),
                        Text = this.context.lease.ContractNumber,
                    };
                    this.context.documentReferenceBox = new global::Microsoft.UI.Xaml.Controls.TextBox
                    {
                        Header = buildingUnitsWindow.T("Поврзан документ/архивски број (за дополнување)", "Linked document/archive reference (to complete)"),
                        Text = this.context.lease.DocumentReference,
                        PlaceholderText = buildingUnitsWindow.T("Број или архивска референца на документот", "Document number or archive reference"),
                    };
                    // The start picker gets the lease's StartDate, which is today for a new lease.
                    // The end picker gets EndDate, which a new lease leaves unset.
                    this.context.leaseStartBox = global::BrileTra.Views.BuildingUnitsWindow.DateBox(buildingUnitsWindow.T("Почеток на закуп", "Lease start"), this.context.lease.StartDate);
                    this.context.leaseEndBox = global::BrileTra.Views.BuildingUnitsWindow.DateBox(buildingUnitsWindow.T("Крај на закуп (незадолжително)", "Lease end (optional)"), this.context.lease.EndDate);
                    // The status options come from MunicipalSubmissionStatusOptions, and the
                    // lease's current status code is passed as the initial choice.
                    this.context.municipalStatusBox = global::BrileTra.Views.BuildingUnitsWindow.OptionBox(buildingUnitsWindow.T("Доставување до општина", "Municipal submission"), buildingUnitsWindow.MunicipalSubmissionStatusOptions(), this.context.lease.MunicipalSubmissionStatus);
                    this.context.municipalDateBox = global::BrileTra.Views.BuildingUnitsWindow.DateBox(buildingUnitsWindow.T("Датум на доставување", "Submission date"), this.context.lease.MunicipalSubmissionDate);
                    this.context.municipalReferenceBox = new global::Microsoft.UI.Xaml.Controls.TextBox
                    {
                        Header = buildingUnitsWindow.T("Општинска/архивска референца", "Municipal/archive reference"),
                        Text = this.context.lease.MunicipalSubmissionReference,
                    };
                    // The note box is held in noteBox rather than inside context, and it is
                    // cleared together with context when the method finishes.
                    global::Microsoft.UI.Xaml.Controls.TextBox textBox = new global::Microsoft.UI.Xaml.Controls.TextBox();
                    textBox.Header = buildingUnitsWindow.T("Забелешка за закуп", "Lease note");
                    textBox.Text = this.context.lease.Note;
                    textBox.AcceptsReturn = true;
                    textBox.TextWrapping = global::Microsoft.UI.Xaml.TextWrapping.Wrap;
                    textBox.MinHeight = 78.0;
                    this.noteBox = textBox;
                    // The validation text block is kept in the context so that code outside this
                    // method can change its text. It is also placed inside the collapsed
                    // validation panel built next.
                    this.context.validationText = buildingUnitsWindow.ValidationText();
                    global::BrileTra.Views.BuildingUnitsWindow.LeaseEditorContext ma2 = this.context;
                    global::Microsoft.UI.Xaml.Controls.Border border = new global::Microsoft.UI.Xaml.Controls.Border();
                    // The panel starts collapsed and nothing in this method makes it visible, so a
                    // clean form opens with no error frame shown.
                    border.Visibility = global::Microsoft.UI.Xaml.Visibility.Collapsed;
                    border.Padding = new global::Microsoft.UI.Xaml.Thickness(12.0);
                    border.CornerRadius = new global::Microsoft.UI.Xaml.CornerRadius(8.0);
                    border.BorderThickness = new global::Microsoft.UI.Xaml.Thickness(1.0);
                    border.BorderBrush = global::BrileTra.Services.ThemePalette.Brush(buildingUnitsWindow.WindowRoot, "VelriMexErrorBrush");
                    ma2.validationPanel = border;
                    global::Microsoft.UI.Xaml.Controls.StackPanel stackPanel = new global::Microsoft.UI.Xaml.Controls.StackPanel();
                    stackPanel.Spacing = 4.0;
                    stackPanel.Children.Add(new global::Microsoft.UI.Xaml.Controls.TextBlock
                    {
                        Text = buildingUnitsWindow.T("Договорот не е зачуван", "The lease was not saved"),
                        FontWeight = global::Microsoft.UI.Text.FontWeights.SemiBold,
                    });
                    stackPanel.Children.Add(this.context.validationText);
                    this.context.validationPanel.Child = stackPanel;
                    // The indicator list must exist before the four AddRequiredHeader calls below,
                    // because they run against this context.
                    this.context.indicators = new global::System.Collections.Generic.List<global::System.Action>();
                    // Contract number and lease start get a predicate that always returns true.
                    // The two municipal fields get IsSubmitted instead, so whether they count as
                    // required depends on the selected status.
                    this.context.AddRequiredHeader(this.context.contractNumberBox, buildingUnitsWindow.T("Број на договор за закуп", "Lease agreement number"), () => true, this.context.HasContractNumber);
                    this.context.AddRequiredHeader(this.context.leaseStartBox, buildingUnitsWindow.T("Почеток на закуп", "Lease start"), () => true, this.context.HasLeaseStart);
                    this.context.AddRequiredHeader(this.context.municipalDateBox, buildingUnitsWindow.T("Датум на доставување", "Submission date"), this.context.IsSubmitted, this.context.HasMunicipalDate);
                    this.context.AddRequiredHeader(this.context.municipalReferenceBox, buildingUnitsWindow.T("Општинска/архивска референца", "Municipal/archive reference"), this.context.IsSubmitted, this.context.HasMunicipalReference);
                    // These three boxes share one TextChanged handler. leaseEndBox gets no change
                    // handler here. documentReferenceBox also gets a second handler,
                    // OnDocumentReferenceChanged, further down.
                    global::Microsoft.UI.Xaml.Controls.TextBox[] array = new global::Microsoft.UI.Xaml.Controls.TextBox[3]
                    {
                        this.context.contractNumberBox,
                        this.context.documentReferenceBox,
                        this.context.municipalReferenceBox,
                    };
                    // Any keystroke in these three boxes triggers OnTextChanged. Date and status
                    // changes use their own handlers, wired just below.
                    foreach (global::Microsoft.UI.Xaml.Controls.TextBox textBox2 in array)
                    {
                        textBox2.TextChanged += this.context.OnTextChanged;
                    }
                    this.context.leaseStartBox.DateChanged += this.context.OnLeaseDateChanged;
                    this.context.municipalDateBox.DateChanged += this.context.OnMunicipalDateChanged;
                    this.context.municipalStatusBox.SelectionChanged += this.context.OnStatusChanged;
                    // Called once after all the wiring, so the headers show the state of the
                    // starting values before the user edits anything.
                    this.context.RefreshIndicators();
                    global::Microsoft.UI.Xaml.Controls.StackPanel stackPanel2 = new global::Microsoft.UI.Xaml.Controls.StackPanel();
                    stackPanel2.Spacing = 11.0;
                    stackPanel2.Children.Add(buildingUnitsWindow.LegalBasisPanel(
                        buildingUnitsWindow.T("Правна основа", "Legal basis"),
                        buildingUnitsWindow.T("Член 113 став (1) точки 7 и 8 бара во регистарот да се евидентираат становите под закуп и договорот за закуп. Став (2) бара секоја промена веднаш да се достави до општината.", "Housing Law Article 113(1)(7) and (8) requires rented units and lease agreements to be recorded. Paragraph (2) requires every change to be promptly submitted to the municipality.")));
                    Microsoft.UI.Xaml.Controls.UIElementCollection children = stackPanel2.Children;
                    global::Microsoft.UI.Xaml.Controls.Border border2 = new global::Microsoft.UI.Xaml.Controls.Border();
                    border2.Padding = new global::Microsoft.UI.Xaml.Thickness(12.0);
                    border2.CornerRadius = new global::Microsoft.UI.Xaml.CornerRadius(8.0);
                    border2.Background = global::BrileTra.Services.ThemePalette.Brush(buildingUnitsWindow.WindowRoot, "VelriMexSurfaceRaisedBrush");
                    global::Microsoft.UI.Xaml.Controls.Border border3 = border2;
                    global::Microsoft.UI.Xaml.Controls.StackPanel stackPanel3 = new global::Microsoft.UI.Xaml.Controls.StackPanel();
                    stackPanel3.Spacing = 3.0;
                    stackPanel3.Children.Add(new global::Microsoft.UI.Xaml.Controls.TextBlock
                    {
                        // A null, empty or whitespace display name is replaced by a fixed
                        // placeholder label, so the tenant card never shows a blank title.
                        Text = string.IsNullOrWhiteSpace(this.context.tenant.DisplayName) ? buildingUnitsWindow.T("Лице без име", "Unnamed person") : this.context.tenant.DisplayName,
                        FontSize = 16.0,
                        FontWeight = global::Microsoft.UI.Text.FontWeights.SemiBold,
                    });
                    stackPanel3.Children.Add(new global::Microsoft.UI.Xaml.Controls.TextBlock
                    {
                        Text = buildingUnitsWindow.T("Избрано лице со улога „Закупец“", "Selected person with the Tenant role"),
                        Foreground = global::BrileTra.Services.ThemePalette.Brush(buildingUnitsWindow.WindowRoot, "VelriMexMutedTextBrush"),
                    });
                    border3.Child = stackPanel3;
                    children.Add(border2);
                    stackPanel2.Children.Add(new global::Microsoft.UI.Xaml.Controls.TextBlock
                    {
                        Text = buildingUnitsWindow.T("* Црвено: задолжителното поле не е пополнето. Зелено: пополнето е. Полињата без ѕвездичка се незадолжителни за избраниот статус.", "* Red: the required field is missing. Green: completed. Fields without an asterisk are optional for the selected status."),
                        TextWrapping = global::Microsoft.UI.Xaml.TextWrapping.Wrap,
                    });
                    // Contract number and document reference form one row of the grid, and lease
                    // start and lease end form the next.
                    stackPanel2.Children.Add(global::BrileTra.Views.BuildingUnitsWindow.TwoColumnGrid(
                        this.context.contractNumberBox,
                        this.context.documentReferenceBox,
                        this.context.leaseStartBox,
                        this.context.leaseEndBox));
                    // referenceStatus is assigned before OnDocumentReferenceChanged is attached
                    // and before UpdateReferenceStatus runs. Both of them therefore see this
                    // TextBlock, which is then added under the grid.
                    this.context.referenceStatus = new global::Microsoft.UI.Xaml.Controls.TextBlock
                    {
                        TextWrapping = global::Microsoft.UI.Xaml.TextWrapping.Wrap,
                    };
                    this.context.documentReferenceBox.TextChanged += this.context.OnDocumentReferenceChanged;
                    this.context.UpdateReferenceStatus();
                    stackPanel2.Children.Add(this.context.referenceStatus);
                    stackPanel2.Children.Add(this.noteBox);
                    stackPanel2.Children.Add(global::BrileTra.Views.BuildingUnitsWindow.SectionText(buildingUnitsWindow.T("Доставување до општина", "Municipal submission")));
                    // The empty Grid fills the fourth cell, so the municipal reference box keeps
                    // its column rather than leaving the layout with three cells.
                    stackPanel2.Children.Add(global::BrileTra.Views.BuildingUnitsWindow.TwoColumnGrid(
                        this.context.municipalStatusBox,
                        this.context.municipalDateBox,
                        this.context.municipalReferenceBox,
                        new global::Microsoft.UI.Xaml.Controls.Grid()));
                    global::Microsoft.UI.Xaml.Controls.Grid grid = new global::Microsoft.UI.Xaml.Controls.Grid();
                    grid.Width = 720.0;
                    grid.RowSpacing = 10.0;
                    // The height cap follows the window but never goes below 240. For example, an
                    // ActualHeight of 900 gives 680, while 400 gives 180, which is raised to 240.
                    grid.MaxHeight = global::System.Math.Max(240.0, buildingUnitsWindow.WindowRoot.ActualHeight - 220.0);
                    global::Microsoft.UI.Xaml.Controls.Grid grid2 = grid;
                    // Row 0 is sized to its content and holds the validation panel, which stays in
                    // row 0 by default. Row 1 takes the rest of the height, so only the form
                    // scrolls and the error frame stays above it.
                    grid2.RowDefinitions.Add(new global::Microsoft.UI.Xaml.Controls.RowDefinition
                    {
                        Height = global::Microsoft.UI.Xaml.GridLength.Auto,
                    });
                    grid2.RowDefinitions.Add(new global::Microsoft.UI.Xaml.Controls.RowDefinition
                    {
                        Height = new global::Microsoft.UI.Xaml.GridLength(1.0, global::Microsoft.UI.Xaml.GridUnitType.Star),
                    });
                    grid2.Children.Add(this.context.validationPanel);
                    global::Microsoft.UI.Xaml.Controls.ScrollViewer scrollViewer = new global::Microsoft.UI.Xaml.Controls.ScrollViewer();
                    scrollViewer.Content = stackPanel2;
                    scrollViewer.VerticalScrollBarVisibility = global::Microsoft.UI.Xaml.Controls.ScrollBarVisibility.Auto;
                    // With horizontal scrolling disabled, the stack panel is measured to the
                    // grid's width, and the wrapping text blocks wrap instead of running off to
                    // the side.
                    scrollViewer.HorizontalScrollBarVisibility = global::Microsoft.UI.Xaml.Controls.ScrollBarVisibility.Disabled;
                    scrollViewer.HorizontalScrollMode = global::Microsoft.UI.Xaml.Controls.ScrollMode.Disabled;
                    global::Microsoft.UI.Xaml.Controls.ScrollViewer scrollViewer2 = scrollViewer;
                    global::Microsoft.UI.Xaml.Controls.Grid.SetRow(scrollViewer2, 1);
                    grid2.Children.Add(scrollViewer2);
                    global::Microsoft.UI.Xaml.Controls.ContentDialog contentDialog = new global::Microsoft.UI.Xaml.Controls.ContentDialog();
                    // A WinUI ContentDialog must be given the XamlRoot of the window it is shown
                    // in before ShowAsync is called.
                    contentDialog.XamlRoot = buildingUnitsWindow.WindowRoot.XamlRoot;
                    contentDialog.Title = this.source == null ? buildingUnitsWindow.T("Нов договор за закуп", "New lease agreement") : buildingUnitsWindow.T("Измени договор за закуп", "Edit lease agreement");
                    contentDialog.Content = grid2;
                    contentDialog.PrimaryButtonText = buildingUnitsWindow.T("Зачувај", "Save");
                    contentDialog.CloseButtonText = buildingUnitsWindow.T("Откажи", "Cancel");
                    contentDialog.DefaultButton = global::Microsoft.UI.Xaml.Controls.ContentDialogButton.Primary;
                    global::Microsoft.UI.Xaml.Controls.ContentDialog contentDialog2 = contentDialog;
                    // Raising the dialog's maximum width lets the 720-wide content grid fit
                    // without being clipped.
                    contentDialog2.Resources["ContentDialogMaxWidth"] = 800.0;
                    contentDialog2.PrimaryButtonClick += this.context.OnPrimaryButtonClick;
                    buildingUnitsWindow.WireCorrectionFocus(contentDialog2, new global::System.Collections.Generic.Dictionary<string, global::Microsoft.UI.Xaml.Controls.Control>
                    {
                        // The focus targets are worked out once from the lease values at opening
                        // time, not from later edits. For "lease", an empty contract number gives
                        // the contract box. Otherwise a missing start date gives the start picker,
                        // and if both are set the document reference box is used.
                        ["lease"] = string.IsNullOrWhiteSpace(this.context.lease.ContractNumber) ? this.context.contractNumberBox : ((this.context.lease.StartDate == null) ? this.context.leaseStartBox : this.context.documentReferenceBox),
                        ["reference"] = this.context.documentReferenceBox,
                        ["municipality"] = ((this.context.lease.MunicipalSubmissionStatus != "submitted") ? this.context.municipalStatusBox : ((this.context.lease.MunicipalSubmissionDate != null && this.context.lease.MunicipalSubmissionDate.Value.Date <= global::System.DateTime.Today) ? this.context.municipalReferenceBox : this.context.municipalDateBox)),
                    });
                    // InvalidateMunicipalSubmissionOnChange is attached only when an existing
                    // lease is edited. A new lease skips it, and it receives all eight inputs,
                    // including the note box.
                    if (this.source != null)
                    {
                        global::BrileTra.Views.BuildingUnitsWindow.InvalidateMunicipalSubmissionOnChange(this.context.municipalStatusBox, this.context.municipalDateBox, this.context.municipalReferenceBox, this.context.contractNumberBox, this.context.leaseStartBox, this.context.leaseEndBox, this.context.documentReferenceBox, this.noteBox);
                    }
                    // WindowsRuntimeSystemExtensions turns the dialog's IAsyncOperation into a
                    // task awaiter, so it can be awaited like any other Task result.
                    awaiter = global::System.WindowsRuntimeSystemExtensions.GetAwaiter(contentDialog2.ShowAsync());
                    if (!awaiter.IsCompleted)
                    {
                        // Before suspending, the state is set to 0 and the awaiter is stored in a
                        // field. The builder then receives the struct by ref, so the run that
                        // resumes it takes the else branch with the same awaiter.
                        int num2 = (this.state = 0);
                        num = num2;
                        this.dialogAwaiter = awaiter;
                        this.builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter<global::Microsoft.UI.Xaml.Controls.ContentDialogResult>, global::BrileTra.Views.BuildingUnitsWindow.LeaseEditorStateMachine>(ref awaiter, ref this);
                        return;
                    }
                }
                else
                {
                    // The stored awaiter is taken back and its field cleared, and state -1 marks
                    // the method as running again.
                    awaiter = this.dialogAwaiter;
                    this.dialogAwaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter<global::Microsoft.UI.Xaml.Controls.ContentDialogResult>);
                    int num3 = (this.state = -1);
                    num = num3;
                }
                // Only the Save button counts. The Cancel button, or a dialog closed any other
                // way, makes the task return null and leaves the working lease's fields unwritten.
                if (awaiter.GetResult() != global::Microsoft.UI.Xaml.Controls.ContentDialogResult.Primary)
                {
                    result = null;
                }
                else
                {
                    // All text fields are trimmed before storing, so a contract number of "  12 "
                    // is saved as "12" and a box holding only spaces is saved as an empty string.
                    this.context.lease.ContractNumber = this.context.contractNumberBox.Text.Trim();
                    // Each picked date is cut to its date part, so a value at 14:30 is stored at
                    // midnight of that day. A cleared picker stores null.
                    this.context.lease.StartDate = this.context.leaseStartBox.Date?.DateTime.Date;
                    this.context.lease.EndDate = this.context.leaseEndBox.Date?.DateTime.Date;
                    this.context.lease.DocumentReference = this.context.documentReferenceBox.Text.Trim();
                    this.context.lease.Note = this.noteBox.Text.Trim();
                    // The status code is read from the selected option through SelectedCode, with
                    // "pending" passed as its second argument.
                    this.context.lease.MunicipalSubmissionStatus = global::BrileTra.Views.BuildingUnitsWindow.SelectedCode(this.context.municipalStatusBox, "pending");
                    this.context.lease.MunicipalSubmissionDate = this.context.municipalDateBox.Date?.DateTime.Date;
                    this.context.lease.MunicipalSubmissionReference = this.context.municipalReferenceBox.Text.Trim();
                    // The returned object is context.lease: a new record, or the CloneLease copy
                    // when a lease was edited. The caller's source object is therefore not changed
                    // by this method.
                    result = this.context.lease;
                }
            }
            catch (global::System.Exception ex)
            {
                // State -2 marks the method as finished. context and noteBox are dropped on the
                // failure path as well, so the dialog's controls are not kept alive by this struct.
                this.state = -2;
                this.context = null;
                this.noteBox = null;
                this.builder.SetException(ex);
                return;
            }
            this.state = -2;
            this.context = null;
            this.noteBox = null;
            // Clearing context and noteBox before completing the task drops the struct's
            // references to the dialog's controls. The lease object survives as the task's result.
            this.builder.SetResult((global::BrileTra.Models.BuildingUnitLeaseRecord?)result);
        }

        [global::System.Diagnostics.DebuggerHidden]
        void global::System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(global::System.Runtime.CompilerServices.IAsyncStateMachine stateMachine)
        {
            // Forwards to the builder, which keeps the boxed state machine it will resume.
            this.builder.SetStateMachine(stateMachine);
        }
    }

    [global::System.Runtime.InteropServices.StructLayout(global::System.Runtime.InteropServices.LayoutKind.Auto)]
    private partial struct PartyEditorStateMachine : global::System.Runtime.CompilerServices.IAsyncStateMachine
    {
        /// <summary>
        /// The resume state: -1 before and while running, 0 while EditParty is pending, and -2 once
        /// the task has completed.
        /// </summary>
        public int state;

        /// <summary>
        /// Produces the Task returned by ShowPartyEditorAsync and receives either the editor's
        /// result or its exception.
        /// </summary>
        public global::System.Runtime.CompilerServices.AsyncTaskMethodBuilder<global::BrileTra.Models.BuildingUnitPartyEditorResult?> builder;

        /// <summary>
        /// Handed to EditParty as given, so a null value is passed through unchanged.
        /// </summary>
        public global::BrileTra.Models.BuildingUnitPartyRecord? source;

        public global::BrileTra.Models.BuildingUnitRecord unit;

        public global::BrileTra.Views.BuildingUnitsWindow window;

        private global::BrileTra.Views.BuildingUnitsWindow.PartyEditorState eru;

        private global::Microsoft.UI.Xaml.Controls.CalendarDatePicker erv;

        private global::Microsoft.UI.Xaml.Controls.CheckBox erw;

        private global::System.Runtime.CompilerServices.TaskAwaiter<global::Microsoft.UI.Xaml.Controls.ContentDialogResult> erx;

        /// <summary>The party editor's own dialog (EditParty), awaited by MoveNext below.</summary>
        private global::System.Runtime.CompilerServices.TaskAwaiter<global::BrileTra.Models.BuildingUnitPartyEditorResult?> editorAwaiter;

        /// <summary>
        /// The two runs meet at GetResult. The first run reaches it when EditParty finishes at
        /// once, and the second reaches it after resuming, so the result is read exactly once.
        /// </summary>
        void global::System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
        {
            // state is the resume state: 0 resumes after the editor, anything else opens it.
            global::BrileTra.Models.BuildingUnitPartyEditorResult? result;
            try
            {
                global::System.Runtime.CompilerServices.TaskAwaiter<global::BrileTra.Models.BuildingUnitPartyEditorResult?> awaiter;
                if (this.state != 0)
                {
                    // EditParty takes the party first and the unit second, the reverse of
                    // ShowPartyEditorAsync's parameter order. An exception thrown during this call
                    // is caught below and faults the task.
                    awaiter = this.window.EditParty(this.source, this.unit).GetAwaiter();
                    if (!awaiter.IsCompleted)
                    {
                        this.state = 0;
                        this.editorAwaiter = awaiter;
                        this.builder.AwaitUnsafeOnCompleted(ref awaiter, ref this);
                        return;
                    }
                }
                else
                {
                    awaiter = this.editorAwaiter;
                    this.editorAwaiter = default;
                    this.state = -1;
                }
                // GetResult rethrows any exception from EditParty's task, so the catch below
                // forwards a failed editor to the caller as well as a thrown one.
                result = awaiter.GetResult();
            }
            catch (global::System.Exception ex)
            {
                // Marking state -2 before SetException ensures the machine is never resumed after
                // the task has faulted.
                this.state = -2;
                this.builder.SetException(ex);
                return;
            }
            this.state = -2;
            this.builder.SetResult(result);
        }

        [global::System.Diagnostics.DebuggerHidden]
        void global::System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(global::System.Runtime.CompilerServices.IAsyncStateMachine stateMachine)
        {
            this.builder.SetStateMachine(stateMachine);
        }
    }

    /// <summary>What ShowLeaseEditorAsync keeps while the lease editor is open: its task builder, the window, the tenant and the lease.</summary>
    private partial struct LeaseEditorStateMachine
    {
        /// <summary>
        /// -1 means not suspended, 0 means waiting on the dialog, and -2 means the task has
        /// completed.
        /// </summary>
        public int state;
        public global::System.Runtime.CompilerServices.AsyncTaskMethodBuilder<global::BrileTra.Models.BuildingUnitLeaseRecord?> builder;
        public global::BrileTra.Views.BuildingUnitsWindow window;
        public global::BrileTra.Models.BuildingUnitPartyRecord tenant;
        public global::BrileTra.Models.BuildingUnitLeaseRecord? source;
        /// <summary>
        /// Created on the first run and cleared on both exit paths, so it exists only while the
        /// dialog is being built or shown.
        /// </summary>
        private global::BrileTra.Views.BuildingUnitsWindow.LeaseEditorContext? context;
        private global::Microsoft.UI.Xaml.Controls.TextBox? noteBox;
        /// <summary>
        /// Holds the pending ShowAsync awaiter between the first MoveNext run and the one that
        /// resumes it.
        /// </summary>
        private global::System.Runtime.CompilerServices.TaskAwaiter<global::Microsoft.UI.Xaml.Controls.ContentDialogResult> dialogAwaiter;
    }

    /// <summary>Opens the lease editor for the tenant; null when it is cancelled.</summary>
    private global::System.Threading.Tasks.Task<global::BrileTra.Models.BuildingUnitLeaseRecord?> ShowLeaseEditorAsync(global::BrileTra.Models.BuildingUnitPartyRecord tenant, global::BrileTra.Models.BuildingUnitLeaseRecord? source)
    {
        // The machine starts in state -1, so the first MoveNext builds the dialog. Start runs that
        // first step on the calling thread, and the returned Task completes only when the dialog
        // result has been handled.
        var stateMachine = new LeaseEditorStateMachine { builder = global::System.Runtime.CompilerServices.AsyncTaskMethodBuilder<global::BrileTra.Models.BuildingUnitLeaseRecord?>.Create(), window = this, tenant = tenant, source = source, state = -1 };
        stateMachine.builder.Start(ref stateMachine);
        return stateMachine.builder.Task;
    }

    /// <summary>Opens the party editor for a new (null) or stored party; null when it is cancelled.</summary>
    private global::System.Threading.Tasks.Task<global::BrileTra.Models.BuildingUnitPartyEditorResult?> ShowPartyEditorAsync(global::BrileTra.Models.BuildingUnitRecord unit, global::BrileTra.Models.BuildingUnitPartyRecord? source)
    {
        // The party editor's machine starts the same way: state -1, run at once by Start, with the
        // Task completing when EditParty's task does.
        var stateMachine = new PartyEditorStateMachine { builder = global::System.Runtime.CompilerServices.AsyncTaskMethodBuilder<global::BrileTra.Models.BuildingUnitPartyEditorResult?>.Create(), window = this, unit = unit, source = source, state = -1 };
        stateMachine.builder.Start(ref stateMachine);
        return stateMachine.builder.Task;
    }
}
