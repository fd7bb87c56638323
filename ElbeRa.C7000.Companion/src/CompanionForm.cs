/*
 * Builds the main window as a column of cards in one scrolling panel, then wires the meter, the
 * runtime folder and the LAN bridge to it. Work starts only when the window is first shown. At
 * that point the bridge is started with callbacks that marshal back to the UI thread, the runtime
 * folder is resolved and connected if complete, and a 2-second timer keeps the event log and
 * bridge text current. Every meter action runs as an async handler guarded by one busy flag, and
 * its result passes through ShowPreflight, which stores the last preflight and re-derives which
 * buttons are usable. Closing stops the timer and disposes the bridge before the coordinator.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using ElbeRa.C7000.Proof;

namespace ElbeRa.C7000.Companion
{
    /// <summary>
    /// The main window: it creates the program's parts for the chosen adapter and shows the
    /// runtime, the meter, the last measurement, the LAN bridge and diagnostics.
    /// </summary>
    internal sealed class CompanionForm : Form
    {
        private readonly NetworkAdapterChoice _adapter;
        private readonly LocalLogStore _logs = new LocalLogStore();
        private readonly MeterCoordinator _coordinator;
        private readonly RuntimeLocationStore _runtimeStore = new RuntimeLocationStore();
        /// <summary>
        /// Every card is added here; AutoScroll lets the column grow past the 760-pixel client
        /// height.
        /// </summary>
        private readonly Panel _content = new Panel { Dock = DockStyle.Fill, AutoScroll = true, Padding = new Padding(18), BackColor = UiTheme.Background };
        /// <summary>
        /// Ticks every 2000 ms on the UI thread and only refreshes views that need no meter call.
        /// </summary>
        private readonly System.Windows.Forms.Timer _refreshTimer = new System.Windows.Forms.Timer { Interval = 2000 };
        private readonly SpectrumPreviewControl _spectrum = new SpectrumPreviewControl();
        private readonly TextBox _events = new TextBox { Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Vertical, Height = 150, Width = 820, BackColor = UiTheme.Field, ForeColor = UiTheme.Muted, BorderStyle = BorderStyle.None };
        /// <summary>
        /// Assigned in BuildLayout, so they are null until the constructor has called it.
        /// </summary>
        private Label _headline, _guidance, _badge, _firmware, _runtimeText, _meterText, _meterAction, _measurementText, _valuesText, _lanText, _diagnosticsText;
        private Button _connect, _recheck, _test, _disconnect, _installDriver, _recoverUsb;
        private RuntimeLocationResolution _resolution;
        /// <summary>
        /// The bridge gets a getter for this field and a callback that assigns it before
        /// marshalling to the UI, so it may be written off the UI thread; volatile keeps those
        /// reads and writes visible across threads.
        /// </summary>
        private volatile PreflightResult _lastPreflight;
        private MeasurementAttempt _lastMeasurement;
        private LanBridgeServer _bridge;
        /// <summary>
        /// True while one meter or driver action is awaiting; each action returns at once if it is
        /// set, so actions never overlap.
        /// </summary>
        private bool _busy;

        public CompanionForm(NetworkAdapterChoice adapter)
        {
            if (adapter == null) throw new ArgumentNullException("adapter");
            _adapter = adapter;
            _coordinator = new MeterCoordinator(_logs);
            Text = "ElbeRa C-7000 Companion " + CompanionConstants.AppVersion;
            BackColor = UiTheme.Background;
            ForeColor = UiTheme.Text;
            ClientSize = new Size(900, 760);
            StartPosition = FormStartPosition.CenterScreen;
            Controls.Add(_content);
            BuildLayout();
            // Parts start on Shown rather than here, so the window handle exists before any
            // callback uses BeginInvoke.
            _refreshTimer.Tick += delegate { RefreshPassiveViews(); };
            Shown += delegate { StartParts(); };
            FormClosing += delegate { StopParts(); };
        }

        private void BuildLayout()
        {
            _headline = Wrapped(UiTheme.Label("Starting the companion", true));
            _headline.Font = new Font(_headline.Font.FontFamily, 15F, FontStyle.Bold);
            _guidance = Wrapped(UiTheme.Label(string.Empty, false));
            _badge = UiTheme.Badge("Not ready", false);
            _firmware = Wrapped(UiTheme.Label(string.Empty, false));
            // The hero card holds the headline, guidance, readiness badge and firmware line that
            // ShowPreflight rewrites.
            AddCard(UiTheme.HeroPanel(), "C-7000 preflight", _headline, _guidance, _badge, _firmware);

            _runtimeText = Wrapped(UiTheme.Label(string.Empty, false));
            AddCard(UiTheme.CardPanel(), "External runtime", _runtimeText,
                Row(ActionButton("Choose Runtime Folder…", false, ChooseRuntimeFolder), ActionButton("Forget Runtime Folder", false, ForgetRuntimeFolder)));

            _meterText = Wrapped(UiTheme.Label("No meter session.", false));
            _meterAction = Wrapped(UiTheme.Label(string.Empty, false));
            // With no resolved runtime the coordinator is asked to connect with a null folder.
            _connect = ActionButton("Connect", true, delegate { RunMeterTask(() => _coordinator.ConnectAsync(_resolution == null ? null : _resolution.Directory)); });
            _recheck = ActionButton("Recheck", false, delegate { RunMeterTask(() => _coordinator.RefreshAsync()); });
            _test = ActionButton("Test Measurement", true, RunTestMeasurement);
            _disconnect = ActionButton("Disconnect", false, Disconnect);
            _installDriver = ActionButton("Install C-7000 Driver", true, InstallDriver);
            _recoverUsb = ActionButton("Recover C-7000 USB", true, RecoverUsb);
            // Both recovery buttons stay hidden until UpdateMeterButtons sees a preflight that
            // calls for them.
            _installDriver.Visible = false;
            _recoverUsb.Visible = false;
            AddCard(UiTheme.CardPanel(), "Meter", _meterText, Row(_connect, _recheck, _test, _disconnect), Row(_installDriver, _recoverUsb), _meterAction);

            _measurementText = Wrapped(UiTheme.Label("No measurement yet.", true));
            _valuesText = Wrapped(UiTheme.Label(string.Empty, false));
            _spectrum.Width = 820;
            _spectrum.Dock = DockStyle.None;
            AddCard(UiTheme.CardPanel(), "Last measurement", _measurementText, _valuesText, _spectrum);

            _lanText = Wrapped(UiTheme.Label("The LAN bridge is starting.", false));
            AddCard(UiTheme.CardPanel(), "LAN bridge", _lanText,
                Row(ActionButton("New Pairing Code", false, delegate { if (_bridge != null) _bridge.RegeneratePairingCode(); }),
                    ActionButton("Forget ElbeRa Devices", false, delegate { if (_bridge != null) _bridge.ForgetAllAuthorizations(); })));

            _diagnosticsText = Wrapped(UiTheme.Label("Recent events", false));
            AddCard(UiTheme.CardPanel(), "Diagnostics", _diagnosticsText,
                Row(ActionButton("Export Diagnostics…", false, ExportDiagnostics), ActionButton("Clear Local Logs", false, ClearLocalLogs)), _events);
        }

        private void StartParts()
        {
            _logs.Info("companion.started", "Companion " + CompanionConstants.AppVersion + " started on the adapter selected for this launch.");
            try
            {
                PairingAuthority pairing = new PairingAuthority();
                BridgeTlsIdentity identity = new BridgeIdentityStore().LoadOrCreate();
                // The bridge shares the coordinator and reads and writes the last preflight
                // through these delegates, so bridge-driven checks and measurements update this
                // window the same way local actions do.
                _bridge = new LanBridgeServer(
                    _adapter,
                    _coordinator,
                    () => _lastPreflight,
                    preflight => { _lastPreflight = preflight; OnUi(() => ShowPreflight(preflight)); },
                    attempt => OnUi(() => ShowMeasurement(attempt)),
                    _logs,
                    identity,
                    pairing);
                // Subscribed before Start so no snapshot raised during startup is missed.
                _bridge.SnapshotChanged += snapshot => OnUi(() => ShowBridge(snapshot));
                _bridge.Start();
            }
            catch (Exception error)
            {
                // A bridge failure is logged and shown, but runtime resolution and the timer below
                // still run.
                _logs.Error("lan.startFailed", error.Message);
                _lanText.Text = "The LAN bridge did not start: " + error.Message;
            }
            // Passing true connects at once when the remembered or default runtime folder is
            // complete.
            ResolveRuntime(true);
            _refreshTimer.Start();
            RefreshPassiveViews();
        }

        private void StopParts()
        {
            _refreshTimer.Stop();
            // The bridge was given the coordinator, so it is disposed first and the coordinator
            // last.
            if (_bridge != null) _bridge.Dispose();
            _bridge = null;
            _coordinator.Dispose();
        }

        private void ResolveRuntime(bool connect)
        {
            // The store decides which folder to use, with the program's own base directory as
            // input.
            _resolution = _runtimeStore.Resolve(AppDomain.CurrentDomain.BaseDirectory);
            // The source of the folder is appended only when the runtime is complete.
            _runtimeText.Text = _resolution.Inspection.Guidance + (_resolution.Inspection.IsComplete ? " (" + _resolution.Source + ")" : string.Empty);
            UpdateMeterButtons();
            // The headline is only taken over while no preflight has been shown, so a real meter
            // state is never replaced by runtime guidance.
            if (_lastPreflight == null && !_resolution.Inspection.IsComplete)
            {
                _headline.Text = "Choose the C-7000 runtime folder";
                _guidance.Text = _resolution.Inspection.Guidance;
            }
            // Forgetting the folder passes false, so only a new or startup resolution triggers a
            // connect.
            if (connect && _resolution.Inspection.IsComplete)
                RunMeterTask(() => _coordinator.ConnectAsync(_resolution.Directory));
        }

        private void ChooseRuntimeFolder()
        {
            using (FolderBrowserDialog dialog = new FolderBrowserDialog { Description = "Choose the folder with C7000_SDK.dll and SkCommIo.dll" })
            {
                if (dialog.ShowDialog(this) != DialogResult.OK) return;
                string error;
                // A refused folder leaves the previous resolution in place and shows the store's
                // reason instead.
                if (!_runtimeStore.TryRemember(dialog.SelectedPath, out error))
                {
                    _runtimeText.Text = error;
                    _logs.Warning("runtime.refused", "The chosen runtime folder was not remembered.");
                    return;
                }
                _logs.Info("runtime.remembered", "The chosen runtime folder was remembered.");
                ResolveRuntime(true);
            }
        }

        private void ForgetRuntimeFolder()
        {
            _runtimeStore.Forget();
            _logs.Info("runtime.forgotten", "The remembered runtime folder was removed.");
            ResolveRuntime(false);
        }

        /// <summary>
        /// Shared shape of the connect and recheck buttons: await the work, show the preflight it
        /// returns, and keep any failure in the window rather than letting it escape the async void
        /// handler.
        /// </summary>
        private async void RunMeterTask(Func<Task<PreflightResult>> work)
        {
            if (_busy) return;
            // SetBusy disables the buttons before the first await, so a second click cannot start
            // another action.
            SetBusy(true);
            try { ShowPreflight(await work()); }
            catch (Exception error) { ShowError("The meter action failed: " + error.Message); }
            finally { SetBusy(false); }
        }

        private async void RunTestMeasurement()
        {
            if (_busy) return;
            SetBusy(true);
            try
            {
                // CancellationToken.None means a test measurement, once started, runs until the
                // coordinator returns or throws.
                TestMeasurementResult result = await _coordinator.TestAsync(CancellationToken.None);
                ShowPreflight(result.Preflight);
                ShowMeasurement(result.Attempt);
            }
            catch (Exception error) { ShowError("The test measurement failed: " + error.Message); }
            finally { SetBusy(false); }
        }

        private async void Disconnect()
        {
            if (_busy) return;
            SetBusy(true);
            try
            {
                await _coordinator.DisconnectAsync();
                // After disconnecting, a refresh is awaited so the window shows the state the
                // meter is left in.
                ShowPreflight(await _coordinator.RefreshAsync());
            }
            catch (Exception error) { ShowError("Disconnect failed: " + error.Message); }
            finally { SetBusy(false); }
        }

        private async void InstallDriver()
        {
            if (_busy) return;
            SetBusy(true);
            _meterAction.Text = "Downloading the official C-7000 driver package…";
            try
            {
                C7000DriverInstallResult result = await C7000DriverInstaller.DownloadAndRunAsync(
                    new Progress<int>(percent => _meterAction.Text = "Downloading the official C-7000 driver package: " + percent.ToString(CultureInfo.InvariantCulture) + " %"));
                // No refresh follows the installer; the message tells the user to select Recheck
                // themselves.
                _meterAction.Text = "The driver installer finished with exit code " + result.ExitCode.ToString(CultureInfo.InvariantCulture) + " (" + result.PackageVersion + "). Select Recheck.";
                _logs.Info("driver.installed", "Driver installer exit code " + result.ExitCode.ToString(CultureInfo.InvariantCulture) + ".");
            }
            catch (Exception error)
            {
                _meterAction.Text = "The driver was not installed: " + error.Message;
                _logs.Error("driver.failed", error.Message);
            }
            finally { SetBusy(false); }
        }

        private async void RecoverUsb()
        {
            // Read once into a local because the volatile field can change between the check and
            // the use; without a preflight there is no USB instance id to restart.
            PreflightResult preflight = _lastPreflight;
            if (_busy || preflight == null) return;
            SetBusy(true);
            try
            {
                int exitCode = await C7000UsbRecovery.RestartAsync(preflight.UsbDeviceInstanceId);
                _meterAction.Text = "USB recovery finished with exit code " + exitCode.ToString(CultureInfo.InvariantCulture) + ".";
                _logs.Info("usb.recovery", "USB recovery helper exit code " + exitCode.ToString(CultureInfo.InvariantCulture) + ".");
                // After the restart helper finishes, a refresh shows whether the meter came back.
                ShowPreflight(await _coordinator.RefreshAsync());
            }
            catch (Exception error)
            {
                _meterAction.Text = "USB recovery did not run: " + error.Message;
                _logs.Error("usb.recoveryFailed", error.Message);
            }
            finally { SetBusy(false); }
        }

        private void ExportDiagnostics()
        {
            using (SaveFileDialog dialog = new SaveFileDialog { Filter = "ZIP archive (*.zip)|*.zip", FileName = "elbera-c7000-diagnostics.zip" })
            {
                if (dialog.ShowDialog(this) != DialogResult.OK) return;
                try
                {
                    // Parts not yet created go in as null, so a report can be built before any
                    // runtime, preflight, measurement or bridge exists.
                    CompanionDiagnosticReport report = DiagnosticExporter.BuildReport(
                        _adapter,
                        _resolution == null ? null : _resolution.Inspection,
                        _lastPreflight,
                        _lastMeasurement,
                        _logs,
                        _bridge == null ? null : _bridge.Snapshot);
                    // The report and the log export text are written together into the chosen ZIP
                    // path.
                    DiagnosticExporter.ExportZip(dialog.FileName, report, _logs.SnapshotExportText());
                    _diagnosticsText.Text = "Diagnostics were written to " + dialog.FileName + ".";
                }
                catch (Exception error)
                {
                    _diagnosticsText.Text = "Diagnostics were not written: " + error.Message;
                }
            }
        }

        private void ClearLocalLogs()
        {
            _logs.ClearLocalLogs();
            _diagnosticsText.Text = "Local logs were cleared.";
            // Refreshing at once empties the event box without waiting for the next tick.
            RefreshPassiveViews();
        }

        private void ShowPreflight(PreflightResult preflight)
        {
            // A null preflight leaves the whole display and the stored preflight unchanged.
            if (preflight == null) return;
            _lastPreflight = preflight;
            _headline.Text = preflight.Headline;
            _guidance.Text = preflight.Guidance;
            _badge.Text = preflight.IsReady ? "READY" : "NOT READY";
            _badge.ForeColor = preflight.IsReady ? UiTheme.Success : UiTheme.Warning;
            _badge.BackColor = preflight.IsReady ? UiTheme.SuccessSoft : UiTheme.AccentSoft;
            // Shows "unknown" when no firmware status is given, and adds the SDK version only when
            // present.
            _firmware.Text = "Firmware: " + (preflight.FirmwareStatus ?? "unknown") + (preflight.SdkAssemblyVersion == null ? string.Empty : " · SDK " + preflight.SdkAssemblyVersion);
            // One line for the code plus device status and ring when a device is known, then
            // optional lines for configuration and USB state, for example "State: ready · device …
            // · ring …".
            _meterText.Text = "State: " + preflight.Code
                + (preflight.Device == null ? string.Empty : " · device " + MeterEngine.DeviceStatusName(preflight.Device.Status) + " · ring " + MeterEngine.RingName(preflight.Device.Ring))
                + (preflight.Configuration == null ? string.Empty : Environment.NewLine + "Configuration: " + preflight.Configuration.Description)
                + (preflight.UsbDriverState == null ? string.Empty : Environment.NewLine + "USB: " + preflight.UsbDriverState);
            UpdateMeterButtons();
        }

        private void ShowMeasurement(MeasurementAttempt attempt)
        {
            if (attempt == null) return;
            // Kept so ExportDiagnostics can include the latest attempt.
            _lastMeasurement = attempt;
            _measurementText.Text = (attempt.Success ? "Valid reading" : "Reading needs attention") + " — " + attempt.Classification;
            CompleteMeasurement result = attempt.Result;
            // Part puts "—" in place of any missing group or value, so a result with no CIE 1931
            // group shows "x —   y —" and the rest still prints.
            _valuesText.Text = attempt.Explanation + (result == null ? string.Empty : Environment.NewLine
                + "x " + Part(result.Cie1931, r => r.X) + "   y " + Part(result.Cie1931, r => r.Y)
                + "   CCT " + Part(result.ColorTemperature, r => r.Cct) + " K   Duv " + Part(result.ColorTemperature, r => r.Duv)
                + "   " + Part(result.Illuminance, r => r.Lux) + " lx   Ra " + Part(result.ColorRenderingIndexes, r => r.Ra)
                + "   TM-30 Rf " + Part(result.Tm30, r => r.Rf) + "   Rg " + Part(result.Tm30, r => r.Rg));
            // Passing null clears the chart when the attempt carries no result.
            _spectrum.SetSpectrum(result == null ? null : result.Spectrum1Nanometer);
        }

        private void ShowBridge(LanBridgeSnapshot snapshot)
        {
            if (snapshot == null) return;
            // A null pairing code is shown as expired and its expiry time is left out; otherwise
            // the UTC expiry is shown as local HH:mm:ss.
            _lanText.Text = (snapshot.IsListening ? "Listening on " + snapshot.Endpoint : "Not listening")
                + " · discovery (mDNS) " + (snapshot.DiscoveryReady ? "ready" : "not ready") + Environment.NewLine
                + "Pairing code: " + (snapshot.PairingCode ?? "expired — select New Pairing Code")
                + (snapshot.PairingCode == null ? string.Empty : " (expires " + snapshot.PairingCodeExpiresAtUtc.ToLocalTime().ToString("HH:mm:ss", CultureInfo.InvariantCulture) + ")") + Environment.NewLine
                + "Fingerprint: " + snapshot.ShortFingerprint + " · remembered ElbeRa devices: " + snapshot.AuthorizationCount.ToString(CultureInfo.InvariantCulture) + Environment.NewLine
                + "Controller: " + (snapshot.ControllerName ?? "none")
                + (string.IsNullOrWhiteSpace(snapshot.LastError) ? string.Empty : Environment.NewLine + "Last error: " + snapshot.LastError);
        }

        private void RefreshPassiveViews()
        {
            string text = _logs.SnapshotText();
            // Text is replaced only when it changed, so the 2-second tick does not reset the
            // scroll position while nothing new was logged.
            if (_events.Text != text)
            {
                _events.Text = text;
                // Moving the caret to the end and scrolling keeps the newest event in view.
                _events.SelectionStart = _events.TextLength;
                _events.ScrollToCaret();
            }
            if (_bridge != null) ShowBridge(_bridge.Snapshot);
        }

        /// <summary>
        /// Rebuilds every meter button's state from the busy flag, the runtime resolution and the
        /// last preflight, and runs after each change to any of them.
        /// </summary>
        private void UpdateMeterButtons()
        {
            PreflightResult preflight = _lastPreflight;
            bool runtimeReady = _resolution != null && _resolution.Inspection.IsComplete;
            _connect.Enabled = !_busy && runtimeReady;
            _recheck.Enabled = !_busy;
            // A test needs a preflight whose CanTest is true, not only a connection.
            _test.Enabled = !_busy && preflight != null && preflight.CanTest;
            _disconnect.Enabled = !_busy;
            // The install button appears only for the preflight code "driverMissing", and the
            // recovery button only when the preflight names a USB device instance.
            _installDriver.Visible = preflight != null && preflight.Code == "driverMissing";
            _recoverUsb.Visible = preflight != null && !string.IsNullOrWhiteSpace(preflight.UsbDeviceInstanceId);
            // Visibility and enablement are separate: a visible recovery button is still disabled
            // while an action runs.
            _installDriver.Enabled = _recoverUsb.Enabled = !_busy;
        }

        private void SetBusy(bool busy)
        {
            _busy = busy;
            // The wait cursor follows the flag, and the refresh shows events logged during the
            // action.
            UseWaitCursor = busy;
            UpdateMeterButtons();
            RefreshPassiveViews();
        }

        private void ShowError(string message)
        {
            _meterAction.Text = message;
            _logs.Error("companion.actionFailed", message);
        }

        private void OnUi(Action action)
        {
            // Callbacks that arrive after the window is gone are dropped.
            if (IsDisposed || Disposing) return;
            if (!InvokeRequired) { action(); return; }
            // BeginInvoke posts without waiting, so a bridge thread never blocks on the UI; the
            // InvalidOperationException it throws when no window handle is available is swallowed.
            try { BeginInvoke(action); }
            catch (InvalidOperationException) { }
        }

        private void AddCard(Panel card, string eyebrow, params Control[] controls)
        {
            // The stack sits inside the card's padding and auto-sizes to its children, so each
            // card grows with its wrapped labels.
            FlowLayoutPanel stack = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, WrapContents = false, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, BackColor = card.BackColor, Location = new Point(card.Padding.Left, card.Padding.Top) };
            stack.Controls.Add(UiTheme.Eyebrow(eyebrow));
            stack.Controls.AddRange(controls);
            card.Controls.Add(stack);
            _content.Controls.Add(card);
            // A docked control at the front of the order is laid out last, so each new card goes
            // below the ones before it.
            card.BringToFront();
        }

        private static FlowLayoutPanel Row(params Control[] controls)
        {
            // Buttons in a row are laid out left to right without wrapping, 8 pixels below the
            // control above.
            FlowLayoutPanel row = new FlowLayoutPanel { FlowDirection = FlowDirection.LeftToRight, WrapContents = false, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, Margin = new Padding(0, 8, 0, 0) };
            row.Controls.AddRange(controls);
            return row;
        }

        private static Button ActionButton(string text, bool primary, Action action)
        {
            Button button = UiTheme.Button(text, primary);
            // Each button runs its action on Click; the handlers above guard against overlap
            // themselves.
            button.Click += delegate { action(); };
            return button;
        }

        private static Label Wrapped(Label label)
        {
            // Width is capped at 820 pixels and height 0 leaves it unbounded, so long text wraps
            // inside the card.
            label.MaximumSize = new Size(820, 0);
            return label;
        }

        private static string Part<T>(T group, Func<T, string> value) where T : class
        {
            // Returns "—" when the group is null or the selected value is null, so one missing
            // reading never blanks the line.
            return group == null ? "—" : value(group) ?? "—";
        }
    }
}
