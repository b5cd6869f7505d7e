using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Windows.Forms;
using CalraVia.Core.Resources;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.DeviceSelector;
using CalraVia.GUI.PlantManager;
using CalraVia.GUIDirector.DataFlow;
using CalraVia.GUIDirector.Factories;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.SDC;
using CalraVia.SdcComponent;
using Xunit;
using Xunit.Abstractions;

[assembly: TestCollectionOrderer("CalraVia.GUIDirector.Tests.ExitLastOrderer", "CalraVia.GUIDirector.Tests")]

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// The director as Main makes it, on a thread of its own that runs the message loop (the program's main thread).
    /// Under Mono its Init stops where it creates the validity panel (WPF); the fixture then makes the rest of what
    /// Init makes, as CreateModules and CreateProtocolManager make it, without the WPF validity panel and without
    /// the main window that docks it: the SDC panel goes into a WinForms form of its own.
    /// </summary>
    public sealed class DirectorFixture : IDisposable
    {
        internal static readonly string Here = Path.GetDirectoryName(typeof(DirectorFixture).Assembly.Location);

        private static readonly object _lock = new object();
        private static Thread _ui;
        private static Form _form;
        private static Managers.GUIDirector _director;
        private static Exception _initError;

        /// <summary>The form that holds the SDC panel (the main window would dock it).</summary>
        internal Form Form
        {
            get { return _form; }
        }

        /// <summary>The one director of the test run: the collections share it (the exit test ends it, last).</summary>
        internal Managers.GUIDirector Director
        {
            get { return _director; }
        }

        /// <summary>Where Init stopped under Mono.</summary>
        internal Exception InitError
        {
            get { return _initError; }
        }

        public DirectorFixture()
        {
            lock (_lock)
            {
                if (_ui != null)
                    return;

                // Mono's file dialogs remember their last folder in ~/.mono/mwf_config and spin without end when
                // that folder is gone, as the plant tests' work folders are after their run: start without it.
                File.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ".mono", "mwf_config"));

                Exception error = null;
                ManualResetEvent ready = new ManualResetEvent(false);
                _form = new Form();
                _ui = new Thread(() =>
                {
                    try
                    {
                        Start();
                    }
                    catch (Exception ex)
                    {
                        error = ex;
                    }
                    ready.Set();
                    if (error == null)
                        Application.Run(_form);
                });
                _ui.SetApartmentState(ApartmentState.STA);
                _ui.IsBackground = true;
                _ui.Start();
                ready.WaitOne();
                if (error != null)
                    ExceptionDispatchInfo.Capture(error).Throw();
            }
        }

        private void Start()
        {
            // Main: the appParams out of AppParams.dll (beside the program: here beside the tests), then the ini file
            GenericUtilities.ExtractAppParamsXml(Path.Combine(Here, "AppParams.dll"), Path.Combine(Path.GetTempPath(), "appParams.xml"));
            Program.CreateIni();

            _director = new Managers.GUIDirector();
            try
            {
                _director.Init();
            }
            catch (TypeLoadException ex)
            {
                _initError = ex;
            }

            if (InitError != null)
                CreateModulesWithoutWpf();
        }

        private void CreateModulesWithoutWpf()
        {
            TxtResourceManager rm = Localize.ApplicationResourceManager;
            string lang = AppAttributes.Language;
            string basePath = Get<string>("_basePath");
            DeviceAttributes device = Get<DeviceAttributes>("_deviceAttributes");

            CalraVia.SVM.SVM svm = (CalraVia.SVM.SVM)new SVMFactory().GetModule(basePath, device.SvmXmlFileName, rm, lang);
            Set("_svm", svm);
            svm.ValidatyItemReady += (CalraVia.SVM.ValidatyItemReadyEventHandler)Handler(typeof(CalraVia.SVM.ValidatyItemReadyEventHandler), "svm_ValidatyItemReady");
            svm.ErrorCollected += (ErrorCollectedEventHandler)Handler(typeof(ErrorCollectedEventHandler), "module_ErrorCollected");

            SDCManager sdc = (SDCManager)new SDCFactory().GetModule(GenericUtilities.ThemeParser, AppAttributes.Brand, AppAttributes.SoftwareFriendlyName, basePath, AppFolderManager.GetFolder(FolderTypes.TemporaryFolder), device.SdcXmlFileName ?? AppAttributes.SdcXmlFileName, rm, lang, false, LogManager.GetLogLevel(), LogManager.MyLogger);
            sdc.InitComponents();
            Set("_sdc", sdc);
            sdc.ProjectModified += (ProjectModifiedEventHandler)Handler(typeof(ProjectModifiedEventHandler), "sdc_ProjectModified");
            sdc.ErrorCollected += (ErrorCollectedEventHandler)Handler(typeof(ErrorCollectedEventHandler), "module_ErrorCollected");

            // the plant manager as CreateModules makes it (its WPF panel is made on first use only)
            PlantManagerManager plantManager = new PlantManagerManager();
            Set("_plantManager", plantManager);
            plantManager.DeviceDropped += (DeviceDroppedEventHandler)Handler(typeof(DeviceDroppedEventHandler), "plantManager_DeviceDropped");
            Set("_deviceSelector", new DeviceSelectorManager(Path.Combine(basePath, AppAttributes.PlantManagerXmlFileName)));

            Call("CreateProtocolManager");

            PlantDataFlowHelper dataFlow = Get<PlantDataFlowHelper>("_dataFlow");
            Guid guid = Guid.NewGuid();
            dataFlow.CreateDeviceDataFlowHelper(guid, "1");
            dataFlow.SetCurrentGuid(guid);

            // Run: the panel where the main window would dock it, the new project, the first step's tab as the
            // panel's tab navigation shows it
            Form.Size = new System.Drawing.Size(900, 600);
            Form.Controls.Add(sdc.Sdc);
            Form.Show();
            Director.guiMaster_NewProjectRequested(this, null);
            sdc.GoToStep(0);
        }

        /// <summary>Runs on the director's thread; what it throws is thrown here.</summary>
        internal void Ui(Action action)
        {
            Exception error = null;
            Form.Invoke((MethodInvoker)(() =>
            {
                try
                {
                    action();
                }
                catch (Exception ex)
                {
                    error = ex;
                }
            }));
            if (error != null)
                ExceptionDispatchInfo.Capture(error).Throw();
        }

        internal T Ui<T>(Func<T> func)
        {
            T result = default(T);
            Ui(() => { result = func(); });
            return result;
        }

        /// <summary>
        /// Answers the next message box that the director's thread shows (MessageBox is modal) and keeps its texts.
        /// Call it on the director's thread, before the call that shows the box (other windows, such as file dialogs and
        /// progress dialogs, are left alone).
        /// </summary>
        internal List<string> AnswerNextMessage(DialogResult answer)
        {
            List<string> texts = new List<string>();
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 200 };
            timer.Tick += (sender, e) =>
            {
                foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().DeclaringType == typeof(MessageBox)).ToList())
                {
                    timer.Stop();
                    texts.Add(box.Text);
                    texts.AddRange(box.GetType().GetFields(BindingFlags.NonPublic | BindingFlags.Instance).Where(f => f.FieldType == typeof(string)).Select(f => (string)f.GetValue(box)).Where(t => t != null));
                    box.DialogResult = answer;
                    box.Close();
                }
            };
            timer.Start();
            return texts;
        }

        /// <summary>
        /// Answers the next file dialogs that the director's thread shows, one file name each (the dialog's name box
        /// and its Open/Save button). Call it on the director's thread, before the call that shows them.
        /// </summary>
        internal void AnswerFileDialogs(params string[] fileNames)
        {
            Queue<string> names = new Queue<string>(fileNames);
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 200 };
            timer.Tick += (sender, e) =>
            {
                Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f != Form);
                if (box == null)
                    return;
                object dialog = Member(box, "owner");
                ((Control)Member(dialog, "fileNameComboBox")).Text = names.Dequeue();
                ((Button)Member(dialog, "openSaveButton")).PerformClick();
                if (names.Count == 0)
                    timer.Stop();
            };
            timer.Start();
        }

        /// <summary>Runs start and gives the validator's first result that has what is wanted.</summary>
        internal ProjectValidity Validated(Action start, Func<ProjectValidity, bool> wanted)
        {
            CalraVia.SVM.SVM svm = Get<CalraVia.SVM.SVM>("_svm");
            ProjectValidity result = null;
            ManualResetEvent done = new ManualResetEvent(false);
            CalraVia.SVM.ValidatyItemReadyEventHandler handler = v =>
            {
                if (wanted(v))
                {
                    result = v;
                    done.Set();
                }
            };
            svm.ValidatyItemReady += handler;
            try
            {
                start();
                Assert.True(done.WaitOne(10000));
            }
            finally
            {
                svm.ValidatyItemReady -= handler;
            }
            return result;
        }

        private static object Member(object target, string name)
        {
            for (Type type = target.GetType(); ; type = type.BaseType)
            {
                FieldInfo field = type.GetField(name, BindingFlags.NonPublic | BindingFlags.Instance);
                if (field != null)
                    return field.GetValue(target);
            }
        }

        internal T Get<T>(string field)
        {
            return (T)Field(field).GetValue(Director);
        }

        internal void Set(string field, object value)
        {
            Field(field).SetValue(Director, value);
        }

        internal object Call(string method, params object[] args)
        {
            try
            {
                return typeof(Managers.GUIDirector).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(Director, args);
            }
            catch (TargetInvocationException ex)
            {
                ExceptionDispatchInfo.Capture(ex.InnerException).Throw();
                throw;
            }
        }

        private Delegate Handler(Type type, string method)
        {
            return Delegate.CreateDelegate(type, Director, typeof(Managers.GUIDirector).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance));
        }

        private static FieldInfo Field(string name)
        {
            return typeof(Managers.GUIDirector).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance);
        }

        public void Dispose()
        {
            // the director's thread is a background thread: it ends with the test run
        }
    }

    [CollectionDefinition("Director")]
    public class DirectorCollection : ICollectionFixture<DirectorFixture>
    {
    }

    /// <summary>The exit ends the director: its collection runs after the others.</summary>
    [CollectionDefinition("Exit")]
    public class ExitCollection : ICollectionFixture<DirectorFixture>
    {
    }

    public class ExitLastOrderer : ITestCollectionOrderer
    {
        public IEnumerable<ITestCollection> OrderTestCollections(IEnumerable<ITestCollection> testCollections)
        {
            return testCollections.OrderBy(c => c.DisplayName == "Exit" ? 1 : 0);
        }
    }
}
