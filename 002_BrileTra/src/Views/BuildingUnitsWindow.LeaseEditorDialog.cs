namespace BrileTra.Views;

public sealed partial class BuildingUnitsWindow : 
    global::Microsoft.UI.Xaml.Window
{
    private partial struct pl : global::System.Runtime.CompilerServices.IAsyncStateMachine
    {
        void global::System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
        {
            // erl is the resume state: 0 means the dialog await has completed and execution
            // resumes after it; any other value means a first run that builds the dialog.
            int num = this.erl;
            global::BrileTra.Views.BuildingUnitsWindow buildingUnitsWindow = this.ern;
            global::BrileTra.Models.BuildingUnitLeaseRecord? result;
            try
            {
                global::System.Runtime.CompilerServices.TaskAwaiter<global::Microsoft.UI.Xaml.Controls.ContentDialogResult> awaiter;
                if (num != 0)
                {
                    this.ero = new global::BrileTra.Views.BuildingUnitsWindow.LeaseEditorContext();
                    global::BrileTra.Views.BuildingUnitsWindow.LeaseEditorContext ma = this.ero;
                    ma.eet = this.ern;
                    ma.tenant = this.tenant;
                    // A new lease starts with UnitID and TenantPartyID taken from the tenant and
                    // today as the start date. An existing lease goes through CloneLease, and the
                    // box values are written only into ero.lease, never into source.
                    this.ero.lease = this.source == null
                        ? new global::BrileTra.Models.BuildingUnitLeaseRecord
                        {
                            UnitID = this.ero.tenant.UnitID,
                            TenantPartyID = this.ero.tenant.ID,
                            StartDate = global::System.DateTime.Today,
                        }
                        : global::BrileTra.Views.BuildingUnitsWindow.CloneLease(this.source);
                    this.ero.contractNumberBox = new global::Microsoft.UI.Xaml.Controls.TextBox
                    {
                        Header = buildingUnitsWindow.T("Број на договор за закуп", "Lease agreement number"),
                        Text = this.ero.lease.ContractNumber,
                    };
                    this.ero.documentReferenceBox = new global::Microsoft.UI.Xaml.Controls.TextBox
                    {
                        Header = buildingUnitsWindow.T("Поврзан документ/архивски број (за дополнување)", "Linked document/archive reference (to complete)"),
                        Text = this.ero.lease.DocumentReference,
                        PlaceholderText = buildingUnitsWindow.T("Број или архивска референца на документот", "Document number or archive reference"),
                    };
                    this.ero.leaseStartBox = global::BrileTra.Views.BuildingUnitsWindow.DateBox(buildingUnitsWindow.T("Почеток на закуп", "Lease start"), this.ero.lease.StartDate);
                    this.ero.leaseEndBox = global::BrileTra.Views.BuildingUnitsWindow.DateBox(buildingUnitsWindow.T("Крај на закуп (незадолжително)", "Lease end (optional)"), this.ero.lease.EndDate);
                    this.ero.municipalStatusBox = global::BrileTra.Views.BuildingUnitsWindow.OptionBox(buildingUnitsWindow.T("Доставување до општина", "Municipal submission"), buildingUnitsWindow.MunicipalSubmissionStatusOptions(), this.ero.lease.MunicipalSubmissionStatus);
                    this.ero.municipalDateBox = global::BrileTra.Views.BuildingUnitsWindow.DateBox(buildingUnitsWindow.T("Датум на доставување", "Submission date"), this.ero.lease.MunicipalSubmissionDate);
                    this.ero.municipalReferenceBox = new global::Microsoft.UI.Xaml.Controls.TextBox
                    {
                        Header = buildingUnitsWindow.T("Општинска/архивска референца", "Municipal/archive reference"),
                        Text = this.ero.lease.MunicipalSubmissionReference,
                    };
                    // The note box is held in erp rather than inside ero, and it is cleared
                    // together with ero when the method finishes.
                    global::Microsoft.UI.Xaml.Controls.TextBox textBox = new global::Microsoft.UI.Xaml.Controls.TextBox();
                    textBox.Header = buildingUnitsWindow.T("Забелешка за закуп", "Lease note");
                    textBox.Text = this.ero.lease.Note;
                    textBox.AcceptsReturn = true;
                    textBox.TextWrapping = global::Microsoft.UI.Xaml.TextWrapping.Wrap;
                    textBox.MinHeight = 78.0;
                    this.erp = textBox;
                    // The validation panel starts Collapsed. Nothing in this method makes it
                    // visible.
                    this.ero.validationText = buildingUnitsWindow.ValidationText();
                    global::BrileTra.Views.BuildingUnitsWindow.LeaseEditorContext ma2 = this.ero;
                    global::Microsoft.UI.Xaml.Controls.Border border = new global::Microsoft.UI.Xaml.Controls.Border();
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
                    stackPanel.Children.Add(this.ero.validationText);
                    this.ero.validationPanel.Child = stackPanel;
                    this.ero.indicators = new global::System.Collections.Generic.List<global::System.Action>();
                    this.ero.eex(this.ero.contractNumberBox, buildingUnitsWindow.T("Број на договор за закуп", "Lease agreement number"), () => true, this.ero.eez);
                    this.ero.eex(this.ero.leaseStartBox, buildingUnitsWindow.T("Почеток на закуп", "Lease start"), () => true, this.ero.efa);
                    this.ero.eex(this.ero.municipalDateBox, buildingUnitsWindow.T("Датум на доставување", "Submission date"), this.ero.eey, this.ero.efb);
                    this.ero.eex(this.ero.municipalReferenceBox, buildingUnitsWindow.T("Општинска/архивска референца", "Municipal/archive reference"), this.ero.eey, this.ero.efc);
                    // These three boxes share one TextChanged handler. leaseEndBox gets no change
                    // handler here. documentReferenceBox also gets a second handler, efj, further
                    // down.
                    global::Microsoft.UI.Xaml.Controls.TextBox[] array = new global::Microsoft.UI.Xaml.Controls.TextBox[3]
                    {
                        this.ero.contractNumberBox,
                        this.ero.documentReferenceBox,
                        this.ero.municipalReferenceBox,
                    };
                    foreach (global::Microsoft.UI.Xaml.Controls.TextBox textBox2 in array)
                    {
                        textBox2.TextChanged += this.ero.efe;
                    }
                    this.ero.leaseStartBox.DateChanged += this.ero.eff;
                    this.ero.municipalDateBox.DateChanged += this.ero.efg;
                    this.ero.municipalStatusBox.SelectionChanged += this.ero.efh;
                    this.ero.efd();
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
                        // An empty or whitespace-only DisplayName shows the "Unnamed person" text
                        // instead of a blank heading.
                        Text = string.IsNullOrWhiteSpace(this.ero.tenant.DisplayName) ? buildingUnitsWindow.T("Лице без име", "Unnamed person") : this.ero.tenant.DisplayName,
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
                    stackPanel2.Children.Add(global::BrileTra.Views.BuildingUnitsWindow.TwoColumnGrid(
                        this.ero.contractNumberBox,
                        this.ero.documentReferenceBox,
                        this.ero.leaseStartBox,
                        this.ero.leaseEndBox));
                    this.ero.referenceStatus = new global::Microsoft.UI.Xaml.Controls.TextBlock
                    {
                        TextWrapping = global::Microsoft.UI.Xaml.TextWrapping.Wrap,
                    };
                    this.ero.documentReferenceBox.TextChanged += this.ero.efj;
                    this.ero.efi();
                    stackPanel2.Children.Add(this.ero.referenceStatus);
                    stackPanel2.Children.Add(this.erp);
                    stackPanel2.Children.Add(global::BrileTra.Views.BuildingUnitsWindow.SectionText(buildingUnitsWindow.T("Доставување до општина", "Municipal submission")));
                    // TwoColumnGrid is given four elements, so an empty Grid fills the fourth cell
                    // next to the municipal reference box.
                    stackPanel2.Children.Add(global::BrileTra.Views.BuildingUnitsWindow.TwoColumnGrid(
                        this.ero.municipalStatusBox,
                        this.ero.municipalDateBox,
                        this.ero.municipalReferenceBox,
                        new global::Microsoft.UI.Xaml.Controls.Grid()));
                    global::Microsoft.UI.Xaml.Controls.Grid grid = new global::Microsoft.UI.Xaml.Controls.Grid();
                    grid.Width = 720.0;
                    grid.RowSpacing = 10.0;
                    // The dialog content is kept at least 240 high, and otherwise is 220 less than
                    // the window. For example, a 900-high window gives 680, while a 400-high
                    // window gives 240 because 180 is below the floor.
                    grid.MaxHeight = global::System.Math.Max(240.0, buildingUnitsWindow.WindowRoot.ActualHeight - 220.0);
                    global::Microsoft.UI.Xaml.Controls.Grid grid2 = grid;
                    grid2.RowDefinitions.Add(new global::Microsoft.UI.Xaml.Controls.RowDefinition
                    {
                        Height = global::Microsoft.UI.Xaml.GridLength.Auto,
                    });
                    grid2.RowDefinitions.Add(new global::Microsoft.UI.Xaml.Controls.RowDefinition
                    {
                        Height = new global::Microsoft.UI.Xaml.GridLength(1.0, global::Microsoft.UI.Xaml.GridUnitType.Star),
                    });
                    // The validation panel sits in the Auto row 0, and the scrolling fields go in
                    // the star row 1, so the panel stays in view above the scrolled content.
                    grid2.Children.Add(this.ero.validationPanel);
                    global::Microsoft.UI.Xaml.Controls.ScrollViewer scrollViewer = new global::Microsoft.UI.Xaml.Controls.ScrollViewer();
                    scrollViewer.Content = stackPanel2;
                    scrollViewer.VerticalScrollBarVisibility = global::Microsoft.UI.Xaml.Controls.ScrollBarVisibility.Auto;
                    // With horizontal scrolling off, the wrapping text blocks wrap to the 720
                    // width instead of growing sideways.
                    scrollViewer.HorizontalScrollBarVisibility = global::Microsoft.UI.Xaml.Controls.ScrollBarVisibility.Disabled;
                    scrollViewer.HorizontalScrollMode = global::Microsoft.UI.Xaml.Controls.ScrollMode.Disabled;
                    global::Microsoft.UI.Xaml.Controls.ScrollViewer scrollViewer2 = scrollViewer;
                    global::Microsoft.UI.Xaml.Controls.Grid.SetRow(scrollViewer2, 1);
                    grid2.Children.Add(scrollViewer2);
                    global::Microsoft.UI.Xaml.Controls.ContentDialog contentDialog = new global::Microsoft.UI.Xaml.Controls.ContentDialog();
                    // In a desktop WinUI 3 window a ContentDialog needs the window's XamlRoot
                    // before ShowAsync, or showing it fails.
                    contentDialog.XamlRoot = buildingUnitsWindow.WindowRoot.XamlRoot;
                    contentDialog.Title = this.source == null ? buildingUnitsWindow.T("Нов договор за закуп", "New lease agreement") : buildingUnitsWindow.T("Измени договор за закуп", "Edit lease agreement");
                    contentDialog.Content = grid2;
                    contentDialog.PrimaryButtonText = buildingUnitsWindow.T("Зачувај", "Save");
                    contentDialog.CloseButtonText = buildingUnitsWindow.T("Откажи", "Cancel");
                    contentDialog.DefaultButton = global::Microsoft.UI.Xaml.Controls.ContentDialogButton.Primary;
                    global::Microsoft.UI.Xaml.Controls.ContentDialog contentDialog2 = contentDialog;
                    // Raising ContentDialogMaxWidth to 800 lets the 720-wide grid fit without the
                    // dialog's default maximum width narrowing it.
                    contentDialog2.Resources["ContentDialogMaxWidth"] = 800.0;
                    contentDialog2.PrimaryButtonClick += this.ero.efl;
                    buildingUnitsWindow.WireCorrectionFocus(contentDialog2, new global::System.Collections.Generic.Dictionary<string, global::Microsoft.UI.Xaml.Controls.Control>
                    {
                        // Each focus target is chosen from the lease values at open time, not from
                        // later edits. For "lease", an empty contract number goes to its box, then
                        // a missing start date, and otherwise the document reference. For
                        // "municipality", any status other than "submitted" goes to the status
                        // box. A "submitted" status with a date on or before today goes to the
                        // reference box, and with a missing or future date it goes to the date
                        // box.
                        ["lease"] = string.IsNullOrWhiteSpace(this.ero.lease.ContractNumber) ? this.ero.contractNumberBox : ((this.ero.lease.StartDate == null) ? this.ero.leaseStartBox : this.ero.documentReferenceBox),
                        ["reference"] = this.ero.documentReferenceBox,
                        ["municipality"] = ((this.ero.lease.MunicipalSubmissionStatus != "submitted") ? this.ero.municipalStatusBox : ((this.ero.lease.MunicipalSubmissionDate != null && this.ero.lease.MunicipalSubmissionDate.Value.Date <= global::System.DateTime.Today) ? this.ero.municipalReferenceBox : this.ero.municipalDateBox)),
                    });
                    // InvalidateMunicipalSubmissionOnChange is wired only when an existing lease
                    // is being edited. A new lease skips it.
                    if (this.source != null)
                    {
                        global::BrileTra.Views.BuildingUnitsWindow.InvalidateMunicipalSubmissionOnChange(this.ero.municipalStatusBox, this.ero.municipalDateBox, this.ero.municipalReferenceBox, this.ero.contractNumberBox, this.ero.leaseStartBox, this.ero.leaseEndBox, this.ero.documentReferenceBox, this.erp);
                    }
                    // If ShowAsync has not finished, state 0 and the awaiter are saved and the
                    // method returns. It re-enters through MoveNext with num 0 once the dialog
                    // closes.
                    awaiter = global::System.WindowsRuntimeSystemExtensions.GetAwaiter(contentDialog2.ShowAsync());
                    if (!awaiter.IsCompleted)
                    {
                        int num2 = (this.erl = 0);
                        num = num2;
                        this.erq = awaiter;
                        this.erm.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter<global::Microsoft.UI.Xaml.Controls.ContentDialogResult>, global::BrileTra.Views.BuildingUnitsWindow.pl>(ref awaiter, ref this);
                        return;
                    }
                }
                else
                {
                    // On resumption the saved awaiter is taken back and its field reset, and the
                    // state goes to -1 while the rest runs.
                    awaiter = this.erq;
                    this.erq = default(global::System.Runtime.CompilerServices.TaskAwaiter<global::Microsoft.UI.Xaml.Controls.ContentDialogResult>);
                    int num3 = (this.erl = -1);
                    num = num3;
                }
                // Any result other than Primary, such as Cancel or closing the dialog, returns
                // null. In that case no box value is copied into the lease.
                if (awaiter.GetResult() != global::Microsoft.UI.Xaml.Controls.ContentDialogResult.Primary)
                {
                    result = null;
                }
                else
                {
                    // The text fields are trimmed before they are stored, so whitespace-only input
                    // is saved as an empty string.
                    this.ero.lease.ContractNumber = this.ero.contractNumberBox.Text.Trim();
                    // Date pickers with no date give null, and set dates keep only the calendar
                    // day with the time dropped. The same applies to the end and submission dates
                    // below.
                    this.ero.lease.StartDate = this.ero.leaseStartBox.Date?.DateTime.Date;
                    this.ero.lease.EndDate = this.ero.leaseEndBox.Date?.DateTime.Date;
                    this.ero.lease.DocumentReference = this.ero.documentReferenceBox.Text.Trim();
                    this.ero.lease.Note = this.erp.Text.Trim();
                    // The status is read back through SelectedCode, with "pending" as its second
                    // argument.
                    this.ero.lease.MunicipalSubmissionStatus = global::BrileTra.Views.BuildingUnitsWindow.SelectedCode(this.ero.municipalStatusBox, "pending");
                    this.ero.lease.MunicipalSubmissionDate = this.ero.municipalDateBox.Date?.DateTime.Date;
                    this.ero.lease.MunicipalSubmissionReference = this.ero.municipalReferenceBox.Text.Trim();
                    result = this.ero.lease;
                }
            }
            catch (global::System.Exception ex)
            {
                // State -2 marks the method as finished. ero and erp are dropped on the failure
                // path as well, so the dialog's controls are not kept alive by this struct.
                this.erl = -2;
                this.ero = null;
                this.erp = null;
                this.erm.SetException(ex);
                return;
            }
            this.erl = -2;
            this.ero = null;
            this.erp = null;
            // The result is set only after the references are cleared, in the same order as the
            // failure path.
            this.erm.SetResult((global::BrileTra.Models.BuildingUnitLeaseRecord?)result);
        }

        [global::System.Diagnostics.DebuggerHidden]
        void global::System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(global::System.Runtime.CompilerServices.IAsyncStateMachine stateMachine)
        {
            // The builder is handed the boxed copy of this struct so that later resumptions run on
            // that copy.
            this.erm.SetStateMachine(stateMachine);
        }
    }

    [global::System.Runtime.InteropServices.StructLayout(global::System.Runtime.InteropServices.LayoutKind.Auto)]
    private partial struct pm : global::System.Runtime.CompilerServices.IAsyncStateMachine
    {
        public int err;

        /// <summary>
        /// The result type is nullable, so a null result is a valid outcome of this method.
        /// </summary>
        public global::System.Runtime.CompilerServices.AsyncTaskMethodBuilder<global::BrileTra.Models.BuildingUnitPartyEditorResult?> ers;

        public global::BrileTra.Models.BuildingUnitPartyRecord? source;

        public global::BrileTra.Models.BuildingUnitRecord unit;

        public global::BrileTra.Views.BuildingUnitsWindow ert;

        private global::BrileTra.Views.BuildingUnitsWindow.ms eru;

        private global::Microsoft.UI.Xaml.Controls.CalendarDatePicker erv;

        private global::Microsoft.UI.Xaml.Controls.CheckBox erw;

        private global::System.Runtime.CompilerServices.TaskAwaiter<global::Microsoft.UI.Xaml.Controls.ContentDialogResult> erx;

        /// <summary>The party editor's own dialog (EditParty), awaited by MoveNext below.</summary>
        private global::System.Runtime.CompilerServices.TaskAwaiter<global::BrileTra.Models.BuildingUnitPartyEditorResult?> ery;

        void global::System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
        {
            // err is the resume state: 0 resumes after the editor, anything else opens it.
            global::BrileTra.Models.BuildingUnitPartyEditorResult? result;
            try
            {
                global::System.Runtime.CompilerServices.TaskAwaiter<global::BrileTra.Models.BuildingUnitPartyEditorResult?> awaiter;
                if (this.err != 0)
                {
                    awaiter = this.ert.EditParty(this.source, this.unit).GetAwaiter();
                    if (!awaiter.IsCompleted)
                    {
                        this.err = 0;
                        this.ery = awaiter;
                        this.ers.AwaitUnsafeOnCompleted(ref awaiter, ref this);
                        return;
                    }
                }
                else
                {
                    awaiter = this.ery;
                    this.ery = default;
                    this.err = -1;
                }
                result = awaiter.GetResult();
            }
            catch (global::System.Exception ex)
            {
                this.err = -2;
                this.ers.SetException(ex);
                return;
            }
            this.err = -2;
            this.ers.SetResult(result);
        }

        [global::System.Diagnostics.DebuggerHidden]
        void global::System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(global::System.Runtime.CompilerServices.IAsyncStateMachine stateMachine)
        {
            this.ers.SetStateMachine(stateMachine);
        }
    }

    /// <summary>What ShowLeaseEditorAsync keeps while the lease editor is open: its task builder, the window, the tenant and the lease.</summary>
    private partial struct pl
    {
        public int erl;
        public global::System.Runtime.CompilerServices.AsyncTaskMethodBuilder<global::BrileTra.Models.BuildingUnitLeaseRecord?> erm;
        public global::BrileTra.Views.BuildingUnitsWindow ern;
        public global::BrileTra.Models.BuildingUnitPartyRecord tenant;
        public global::BrileTra.Models.BuildingUnitLeaseRecord? source;
        private global::BrileTra.Views.BuildingUnitsWindow.LeaseEditorContext? ero;
        private global::Microsoft.UI.Xaml.Controls.TextBox? erp;
        private global::System.Runtime.CompilerServices.TaskAwaiter<global::Microsoft.UI.Xaml.Controls.ContentDialogResult> erq;
    }

    /// <summary>Opens the lease editor for the tenant; null when it is cancelled.</summary>
    private global::System.Threading.Tasks.Task<global::BrileTra.Models.BuildingUnitLeaseRecord?> ShowLeaseEditorAsync(global::BrileTra.Models.BuildingUnitPartyRecord tenant, global::BrileTra.Models.BuildingUnitLeaseRecord? source)
    {
        var stateMachine = new pl { erm = global::System.Runtime.CompilerServices.AsyncTaskMethodBuilder<global::BrileTra.Models.BuildingUnitLeaseRecord?>.Create(), ern = this, tenant = tenant, source = source, erl = -1 };
        stateMachine.erm.Start(ref stateMachine);
        return stateMachine.erm.Task;
    }

    /// <summary>Opens the party editor for a new (null) or stored party; null when it is cancelled.</summary>
    private global::System.Threading.Tasks.Task<global::BrileTra.Models.BuildingUnitPartyEditorResult?> ShowPartyEditorAsync(global::BrileTra.Models.BuildingUnitRecord unit, global::BrileTra.Models.BuildingUnitPartyRecord? source)
    {
        var stateMachine = new pm { ers = global::System.Runtime.CompilerServices.AsyncTaskMethodBuilder<global::BrileTra.Models.BuildingUnitPartyEditorResult?>.Create(), ert = this, unit = unit, source = source, err = -1 };
        stateMachine.ers.Start(ref stateMachine);
        return stateMachine.ers.Task;
    }
}
