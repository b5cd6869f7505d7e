using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Threading;
using System.Xml;

using System.Resources;
using System.Runtime.CompilerServices;

using CalraVia.SVM.Model;
using CalraVia.SVM.Model.RulesImplementation;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Utility;
using CalraVia.GUIMasterCommon;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Resources;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SVM
{
    public delegate void ResetValidityItemNeededEventHandler(object sender, Int32 ownerId);
    public delegate void ValidatyItemReadyEventHandler(ProjectValidity projectValidity);
    public delegate void ValidationResultReadyEventHandler();

    enum SVMMode
    {
        Unknown,
        MonoProject,
        MultiProject
    }

    public class SVM : GUIMasterModule
    {
        private String _langCode;
        private SVMMode _svmMode;
        //Il Dictionary contiene le regole valide per i vari deviceType (DeviceTypeIdentifier).
        //Nel caso SVM sia instanziato mono progetto il dictionary deve contenere SOLA una DeviceTypeIdentifier 
        //con DeviceTypeId= int.minvalue e AdditionalInfo = empty Guid;
        private Dictionary<DeviceTypeIdentifier, List<Rule>> _rulesDictionary;
        //La lista delle regole di piano è disponibilie solo nello scenario multi progetto
        private readonly List<Rule> _plantRules;
        //La lista delle regole multi progetto è disponibilie solo nello scenario multi progetto
        private readonly List<IMultiProjectRule> _multiProjectRules;
        //E' il lock object per rendere le chiamate alla Validate thread safe
        private readonly object _lockObject = new Object();

        public Hashtable HtLeafDescription;

        #region Costruttori
        public SVM(String basePath, String configurationXml, String langCode, TxtResourceManager rm)
            : base()
        {
            try
            {
                InitSvmCommon(langCode, rm, SVMMode.MonoProject);
                //il modulo di svm è fortemente sbilanciato verso l'architettura multi progetto
                // pertanto costruisco un dizionario anche nel caso in cui sono in presenza di mono progetto 
                String _configurationXmlPath = Path.Combine(basePath, configurationXml); ;
                _rulesDictionary = new Dictionary<DeviceTypeIdentifier, List<Rule>>(new DeviceTypeIdentifier.EqualityComparer()) 
                {
                    {
                        new DeviceTypeIdentifier(),RuleParser.ParseRules(_configurationXmlPath)
                    }
                };
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    CollectException(ex);
                else
                    CollectException(new BTException(Localize.GetString("err.UnableInit")));
            }
        }
        public SVM(String plantRulesXml, String multiProjectValidationXml, Dictionary<DeviceTypeIdentifier, String> projectRulesXml, Hashtable resourceManagers, String langCode, TxtResourceManager rm) :
            base()
        {
            SetDeviceTypeResourceManager(resourceManagers);
            InitSvmCommon(langCode, rm, SVMMode.MultiProject);
            _plantRules = RuleParser.ParseRules(plantRulesXml);
            List<Rule> multiProjectRules = RuleParser.ParseRules(multiProjectValidationXml);
            if (multiProjectRules == null)
            {
                _multiProjectRules = null;
            }
            else
            {
                _multiProjectRules = new List<IMultiProjectRule>();
                multiProjectRules.ForEach(rule =>
                {
                    if (rule is IMultiProjectRule)
                        _multiProjectRules.Add((IMultiProjectRule)rule);
                });
            }
            _rulesDictionary = new Dictionary<DeviceTypeIdentifier, List<Rule>>(new DeviceTypeIdentifier.EqualityComparer());
            foreach (KeyValuePair<DeviceTypeIdentifier, String> entry in projectRulesXml)
            {
                List<Rule> tempRules = RuleParser.ParseRules(entry.Value);
                if (tempRules != null)
                    _rulesDictionary.Add(entry.Key, tempRules);
            }
        }

        public void SetDeviceTypeResourceManager(Hashtable resourceManagers)
        {
            Localize.DeviceTypeResourceManagers = resourceManagers;
        }

        private void InitSvmCommon(String langCode, TxtResourceManager rm, SVMMode mode)
        {
            _svmMode = mode;
            _langCode = langCode;
            InitLanguageManager();
            Localize.Master = rm;
            HtLeafDescription = new Hashtable();
        }
        #endregion

        #region Events
        private ErrorCollectedEventHandler _errorCollected;
        public override event ErrorCollectedEventHandler ErrorCollected
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this._errorCollected = (ErrorCollectedEventHandler)Delegate.Combine(this._errorCollected, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this._errorCollected = (ErrorCollectedEventHandler)Delegate.Remove(this._errorCollected, value);
            }
        }
        private ValidationResultReadyEventHandler _validationPerformed;
        public event ValidationResultReadyEventHandler ValidationPerformed
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this._validationPerformed = (ValidationResultReadyEventHandler)Delegate.Combine(this._validationPerformed, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this._validationPerformed = (ValidationResultReadyEventHandler)Delegate.Remove(this._validationPerformed, value);
            }
        }
        private ValidatyItemReadyEventHandler _validatyItemReady;
        public event ValidatyItemReadyEventHandler ValidatyItemReady
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this._validatyItemReady = (ValidatyItemReadyEventHandler)Delegate.Combine(this._validatyItemReady, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this._validatyItemReady = (ValidatyItemReadyEventHandler)Delegate.Remove(this._validatyItemReady, value);
            }
        }
        private ResetValidityItemNeededEventHandler _resetValidityItemNeeded;
        public event ResetValidityItemNeededEventHandler ResetValidityItemNeeded
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this._resetValidityItemNeeded = (ResetValidityItemNeededEventHandler)Delegate.Combine(this._resetValidityItemNeeded, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this._resetValidityItemNeeded = (ResetValidityItemNeededEventHandler)Delegate.Remove(this._resetValidityItemNeeded, value);
            }
        }
        #endregion

        #region Validate
        /// <summary>
        /// Esegue, in un thread separato, la validazione dell'XmlDocument in input tenendo in considerazione le sole regole del progetto
        /// </summary>
        /// <param name="projectXml"></param>
        public void Validate(XmlDocument projectXml)
        {
            if (_svmMode != SVMMode.MonoProject)
                throw new BTException(String.Format(Localize.GetString("err.MethodNotSupported"), "Validate", _svmMode));

            lock (_lockObject)
            {
                new Thread(() =>
                {
                    try
                    {
                        List<Rule> rules = _rulesDictionary[new DeviceTypeIdentifier()];
                        ProjectValidity pValidity = new ProjectValidity
                        {
                            OwnerId = -100
                        };
                        pValidity.Merge(DoProjectXmlValidation(projectXml, rules));
                        if (_validatyItemReady != null)
                            _validatyItemReady(pValidity);
                        if (_validationPerformed != null)
                            _validationPerformed();
                    }
                    catch (Exception ex)
                    {
                        if (ex is BTException)
                            CollectException(ex);
                        else
                            CollectException(new BTException(Localize.GetString("err.UnableValidate")));
                    }
                }).Start();
            }
        }

        /// <summary>
        /// Esegue, in un thread separato, la validazione dell'XmlDocument in input, inteso come piano, prendendo in considerazione sia le regole di
        /// piano che le regole di multi progetto.
        /// La validazione è realizzata mediante l'ausilio della lista di ValidationItems, nella quale ciascun 
        /// elemento rappresenta un progetto differente.
        /// </summary>
        /// <param name="plantXml">Documento rappresentativo del piano</param>
        /// <param name="validationItems"></param>
        public void Validate(XmlDocument plantXml, List<ValidationItem> validationItems)
        {
            if (_svmMode != SVMMode.MultiProject)
                throw new BTException(String.Format(Localize.GetString("err.MethodNotSupported"), "Validate", _svmMode));

            lock (_lockObject)
            {
                new Thread(() =>
                {
                    lock (_lockObject)
                    try
                    {
                        List<XmlDocument> allXmlDocs = new List<XmlDocument>();
                        Dictionary<Guid, XmlDocument> xmlDocuments = new Dictionary<Guid, XmlDocument>();
                        validationItems
                        .ForEach(vItem =>
                        {
                            Localize.SetCurrentDeviceRM(vItem.DeviceType);
                            XmlDocument temp = vItem.XmlToValidate;
                            xmlDocuments.Add(vItem.Guid, temp);
                            allXmlDocs.Add(CloneXmlDocumentAddingGuidAttributeToRoot(temp, vItem.Guid));
                            ProjectValidity validity = DoProjectXmlValidation(temp, SVMUtility.GetRules(_rulesDictionary, vItem), vItem.Guid);
                            validity.SetItemsOwnerId();
                            validity.SetItemsGuids();
                            if (_validatyItemReady != null)
                                _validatyItemReady(validity);
                            Localize.ResetCurrentDeviceRM();
                        });
                        if (_resetValidityItemNeeded != null)
                            _resetValidityItemNeeded(this, -101);

                        ProjectValidity plantValidity = DoProjectXmlValidation(plantXml, _plantRules);
                        plantValidity.OwnerId = -101;
                        List<ProjectValidity> itemsToValidate = plantValidity.ToHomogeneousList();
                        if (_validatyItemReady != null)
                            itemsToValidate.ForEach(plValidity =>
                            {
                                _validatyItemReady(plValidity);
                            });

                        if (_resetValidityItemNeeded != null)
                            _resetValidityItemNeeded(this, -102);

                        ProjectValidity multiPrjValidity = DoMultiProjectXmlValidation(xmlDocuments);
                        List<ProjectValidity> multiPrjItemsToValidate = multiPrjValidity.ToHomogeneousList();
                        if (_validatyItemReady != null)
                            multiPrjItemsToValidate.ForEach(plValidity =>
                            {
                                _validatyItemReady(plValidity);
                            });
                        if (_validationPerformed != null)
                            _validationPerformed();
                    }
                    catch (Exception ex)
                    {
                        if (ex is BTException)
                            CollectException(ex);
                        else
                            CollectException(new BTException(Localize.GetString("err.UnableValidate")));
                    }
                }).Start();
            }
        }
        /// <summary>
        /// Esegue la validazione delle regole di multi progetto, la lista delle regole da considerare per il processo sono quelle che sono 
        /// cariacate in fase di costruzione dell'oggetto multi progetto SVM.
        /// </summary>
        /// <param name="allXmlDocs"></param>
        /// <returns></returns>
        private ProjectValidity DoMultiProjectXmlValidation(Dictionary<Guid, XmlDocument> allXmlDocs)
        {
            return DoMultiProjectXmlValidation(allXmlDocs, _multiProjectRules, HtLeafDescription);
        }
        /// <summary>
        /// Metodo di supporto per eseguire la validazione delle regole di multi progetto.
        /// </summary>
        /// <param name="allXmlDocs"></param>
        /// <param name="multiPrjRules"></param>
        /// <param name="htLeafDescription"></param>
        /// <returns></returns>
        private static ProjectValidity DoMultiProjectXmlValidation(Dictionary<Guid, XmlDocument> allXmlDocs,
            List<IMultiProjectRule> multiPrjRules, Hashtable htLeafDescription)
        {
            ProjectValidity retVal = new ProjectValidity();
            if (multiPrjRules != null)
            {
                multiPrjRules.ForEach(rule => retVal.Merge(rule.Validate(allXmlDocs, htLeafDescription)));
            }
            retVal.OwnerId = -102;
            return retVal;
        }
        /// <summary>
        /// Clona l'XmlDocument prendendo in ingressso un XmlDocument di start e l'Guid corrispondente, 
        /// setta la stringa indicante il suddetto Guid sull'attributo "guid" dell root del docuemnto.
        /// </summary>
        /// <param name="startDoc"></param>
        /// <param name="guid"></param>
        /// <returns></returns>
        private static XmlDocument CloneXmlDocumentAddingGuidAttributeToRoot(XmlDocument startDoc, Guid guid)
        {
            XmlDocument clonedXmlDocument = new XmlDocument();
            clonedXmlDocument.LoadXml(startDoc.InnerXml);
            XmlAttribute attribute = clonedXmlDocument.CreateAttribute("guid");
            attribute.Value = guid.ToString();
            clonedXmlDocument.DocumentElement.Attributes.Append(attribute);
            return clonedXmlDocument;
        }
        #endregion

        /// <summary>
        /// Cambia la lingua di localizzazione delle descrizioni delle regole.
        /// La descrizione sono recuperate dalla risorsa corrente che deve essere impostata con relativa chiamata al metodo SetDeviceTypeResourceManager
        /// </summary>
        /// <param name="langCode"> lingua da utilizzare</param>
        /// <param name="masterResource">TxtResourceManager sui cui recuperare le descrizioni</param>
        /// <param name="htLeafDescription">HashTable tra chiavi di testo e descrizione</param>
        [Obsolete("Use ChangeLanguage(string, TxtResourceManager)")]
        public void ChangeLanguage(string langCode, TxtResourceManager masterResource, Hashtable htLeafDescription)
        {
            if (_langCode.Equals(langCode))
                return;
            if (htLeafDescription != null)
                HtLeafDescription = htLeafDescription;
            _langCode = langCode;
            Localize.Master = masterResource;
            InitLanguageManager();
        }

        /// <summary>
        /// Cambia la lingua di localizzazione delle descrizioni delle regole.
        /// La descrizione sono recuperate dalla risorsa corrente che deve essere impostata con relativa chiamata al metodo SetDeviceTypeResourceManager
        /// </summary>
        /// <param name="langCode"> lingua da utilizzare</param>
        /// <param name="masterResource">TxtResourceManager sui cui recuperare le descrizioni</param>
        public override void ChangeLanguage(string langCode, TxtResourceManager masterResource)
        {
            ChangeLanguage(langCode, masterResource, null);
        }
        /// <summary>
        /// metodo utilizzato per disporre le risorse impegnate dal modulo
        /// </summary>
        public void Dispose()
        {
            if (_rulesDictionary != null)
            {
                _rulesDictionary.Clear();
                _rulesDictionary = null;
            }
        }

        private void InitLanguageManager()
        {
            Localize.SvmResourceManager = LanguageManager.InitLanguage("SVM.Resources", String.Format("SVM.strings.{0}", _langCode), _langCode);
        }

        private void CollectException(Exception exception)
        {
            if (_errorCollected != null)
                _errorCollected(this, exception);
            else
            {
                if (exception is BTException)
                    throw exception;
                else
                    throw new BTException(Localize.GetString("err.UnableInit"));
            }
        }

        private ProjectValidity DoProjectXmlValidation(XmlDocument prj, IEnumerable<Rule> rules)
        {
            return DoProjectXmlValidation(prj, rules, Guid.Empty);
        }

        private ProjectValidity DoProjectXmlValidation(XmlDocument prj, IEnumerable<Rule> rules, Guid guid)
        {
            ProjectValidity retValue = new ProjectValidity(-100, guid);
            if (rules == null)
                return retValue;
            foreach (Rule rule in rules)
            {
                retValue.Merge(rule.Validate(prj, HtLeafDescription));
            }
            return retValue;
        }
    }
}
