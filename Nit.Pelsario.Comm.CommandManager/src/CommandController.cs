/*
 * Keeps a process-wide catalog of protocol message templates and maps a frame's FT byte, FC bytes
 * and PD bytes back to a message object. Two static dictionaries are built once, on first use of
 * the class: messageList is keyed by each template's ToString(), and messageListSoft is keyed by
 * FTFC(). TryParse first scans messageList, comparing FT, the whole FC array and the first PD
 * byte. Only if nothing matches does it look up one key in messageListSoft, built from the decimal
 * text of FT and FC. Register and RegisterSoft add templates at run time to those same static
 * dictionaries, so every instance and every later TryParse call sees them. The class is exposed to
 * COM as a dual interface: the dictionaries and their properties are hidden from COM, and the
 * public methods get fixed dispatch ids.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm.Command;

namespace Nit.Pelsario.Comm.CommandManager
{
    /// <summary>
    /// Classe che espone funzioni utili per le comunicazioni
    /// </summary>
    [Guid("A4C36A59-A246-4e31-97CA-A29715FD012C")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class CommandController
    {
        /// <summary>
        /// Dizionario dei messaggi
        /// </summary>
        [ComVisible(false)]
        static private Dictionary<string, IMessage> messageList = Init();
        /// <summary>
        /// Static field initializers run in textual order, so this runs after messageList is built.
        /// If any template constructor throws, or Init or InitSoft adds a repeated key, the failure
        /// surfaces as a TypeInitializationException and the class stays unusable for the rest of
        /// the process.
        /// </summary>
        [ComVisible(false)]
        static private Dictionary<string, IMessageSoft> messageListSoft = InitSoft();
  
        #region Properties
        /// <summary>
        /// Returns the live static dictionary, not a snapshot: entries a caller adds or removes
        /// through it change what TryParse, Register and GetCommandList see. It is hidden from COM
        /// because generic types cannot be exposed through a COM class interface.
        /// </summary>
        [ComVisible(false)]
        public static Dictionary<string, IMessage> CommandsList
        {
            get
            {
                // Every instance shares this one dictionary, including entries added through
                // Register.
                return messageList;
            }
        }        
        /// <summary>
        /// GetCommandListSoft sizes its result array from this property. It returns the same object
        /// that RegisterSoft and TryParse work on.
        /// </summary>
        [ComVisible(false)]
        public static Dictionary<string, IMessageSoft> CommandsListSoft
        {
            get
            {
                return messageListSoft;
            }
        }        
        #endregion
        #region Construction
        /// <summary>
        /// Builds the fixed catalog, one template per message type, each keyed by its own
        /// ToString() text. Whatever values these templates are built with, TryParse and Register
        /// read only their FieldFT, FieldFC and first FieldPD byte, plus Clone() on a match.
        /// Dictionary.Add throws on a repeated key, so two types whose ToString() returns the same
        /// text would abort the type initializer.
        /// </summary>
        [ComVisible(false)]
        static Dictionary<string, IMessage> Init()
        {
            // The whole catalog is filled in this local dictionary and only then assigned to
            // messageList, so the static field never refers to a partly built catalog.
            Dictionary<string, IMessage> retList = new Dictionary<string, IMessage>();
            // Dictionary does not promise an enumeration order. If two templates share FT, FC and
            // first PD byte, which one TryParse returns is not settled by the order of these Add
            // calls, so templates meant to be told apart must differ in at least one of those
            // three.
            Ack ack = new Ack();
            retList.Add(ack.ToString(), (IMessage)ack);
            ExecuteAck executeAck = new ExecuteAck();
            retList.Add(executeAck.ToString(), (IMessage)executeAck);
            ExecuteAckCont executeAckCont = new ExecuteAckCont();
            retList.Add(executeAckCont.ToString(), (IMessage)executeAckCont);
            ExecuteNack executeNack = new ExecuteNack();
            retList.Add(executeNack.ToString(), (IMessage)executeNack);
            // Ex variants are separate entries with their own keys. TryParse can only tell one
            // apart from its base type if FT, FC or the first PD byte differs between the two.
            ExecuteNackEx executeNackEx = new ExecuteNackEx((byte)0);
            retList.Add(executeNackEx.ToString(), (IMessage)executeNackEx);
            AskAddress askAddress = new AskAddress();
            retList.Add(askAddress.ToString(), (IMessage)askAddress);
            ResponseAddress responseAddress = new ResponseAddress((ushort)0, (byte)0);
            retList.Add(responseAddress.ToString(), (IMessage)responseAddress);
            ExecuteAddress executeAddress = new ExecuteAddress((ushort)0, (byte)0);
            retList.Add(executeAddress.ToString(), (IMessage)executeAddress);
            AskAudioTrack askAudioTrack = new AskAudioTrack();
            retList.Add(askAudioTrack.ToString(), (IMessage)askAudioTrack);
            // Templates whose FieldPD is null are skipped by the PD check in TryParse and
            // Register, so they can never be matched there. Likewise, an entry whose FieldFC is
            // null never matches, because both sides' FC must be non-null.
            ResponseAudioTrack responseAudioTrack = new ResponseAudioTrack((ushort)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(responseAudioTrack.ToString(), (IMessage)responseAudioTrack);
            ExecuteAudioTrack executeAudioTrack = new ExecuteAudioTrack((ushort)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(executeAudioTrack.ToString(), (IMessage)executeAudioTrack);
            ResponseAudioTrackEx responseAudioTrackEx = new ResponseAudioTrackEx((ushort)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(responseAudioTrackEx.ToString(), (IMessage)responseAudioTrackEx);
            ExecuteAudioTrackEx executeAudioTrackEx = new ExecuteAudioTrackEx((ushort)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(executeAudioTrackEx.ToString(), (IMessage)executeAudioTrackEx);
            // Each template is added right after it is constructed. A constructor that throws here
            // stops the rest of the catalog from being built and fails the static initializer.
            AskBuffer askBuffer = new AskBuffer();
            retList.Add(askBuffer.ToString(), (IMessage)askBuffer);
            ResponseBuffer responseBuffer = new ResponseBuffer((ushort)0);
            retList.Add(responseBuffer.ToString(), (IMessage)responseBuffer);
            ExecuteBusy executeBusy = new ExecuteBusy();
            retList.Add(executeBusy.ToString(), (IMessage)executeBusy);
            AskBWIcon askBWIcon = new AskBWIcon();
            retList.Add(askBWIcon.ToString(), (IMessage)askBWIcon);
            ResponseBWIcon responseBWIcon = new ResponseBWIcon((ushort)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(responseBWIcon.ToString(), (IMessage)responseBWIcon);
            ExecuteBWIcon executeBWIcon = new ExecuteBWIcon((ushort)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(executeBWIcon.ToString(), (IMessage)executeBWIcon);
            AskBWIconBig askBWIconBig = new AskBWIconBig();
            retList.Add(askBWIconBig.ToString(), (IMessage)askBWIconBig);
            ResponseBWIconBig responseBWIconBig = new ResponseBWIconBig((ushort)0, (ushort)0, (ushort)0, (byte[])null);
            retList.Add(responseBWIconBig.ToString(), (IMessage)responseBWIconBig);
            ExecuteBWIconBig executeBWIconBig = new ExecuteBWIconBig((ushort)0, (ushort)0, (ushort)0, (byte[])null);
            retList.Add(executeBWIconBig.ToString(), (IMessage)executeBWIconBig);
            AskColorIconRGB askColorIconRGB = new AskColorIconRGB();
            retList.Add(askColorIconRGB.ToString(), (IMessage)askColorIconRGB);
            ResponseColorIconRGB responseColorIconRGB = new ResponseColorIconRGB((ushort)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(responseColorIconRGB.ToString(), (IMessage)responseColorIconRGB);
            ExecuteColorIconRGB executeColorIconRGB = new ExecuteColorIconRGB((ushort)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(executeColorIconRGB.ToString(), (IMessage)executeColorIconRGB);
            AskColorIconRGBBig askColorIconRGBBig = new AskColorIconRGBBig();
            retList.Add(askColorIconRGBBig.ToString(), (IMessage)askColorIconRGBBig);
            ResponseColorIconRGBBig responseColorIconRGBBig = new ResponseColorIconRGBBig((ushort)0, (ushort)0, (ushort)0, (byte[])null);
            retList.Add(responseColorIconRGBBig.ToString(), (IMessage)responseColorIconRGBBig);
            ExecuteColorIconRGBBig executeColorIconRGBBig = new ExecuteColorIconRGBBig((ushort)0, (ushort)0, (ushort)0, (byte[])null);
            retList.Add(executeColorIconRGBBig.ToString(), (IMessage)executeColorIconRGBBig);
            AskColorIconYCbCr422 askColorIconYCbCr422 = new AskColorIconYCbCr422();
            retList.Add(askColorIconYCbCr422.ToString(), (IMessage)askColorIconYCbCr422);
            AskColorIconYCbCr422Ex askColorIconYCbCr422Ex = new AskColorIconYCbCr422Ex((short)0);
            retList.Add(askColorIconYCbCr422Ex.ToString(), (IMessage)askColorIconYCbCr422Ex);
            ResponseColorIconYCbCr422 responseColorIconYCbCr422 = new ResponseColorIconYCbCr422((ushort)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(responseColorIconYCbCr422.ToString(), (IMessage)responseColorIconYCbCr422);
            ExecuteColorIconYCbCr422 executeColorIconYCbCr422 = new ExecuteColorIconYCbCr422((ushort)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(executeColorIconYCbCr422.ToString(), (IMessage)executeColorIconYCbCr422);
            AskColorIconYCbCr422Big askColorIconYCbCr422Big = new AskColorIconYCbCr422Big();
            retList.Add(askColorIconYCbCr422Big.ToString(), (IMessage)askColorIconYCbCr422Big);
            AskColorIconYCbCr422BigEx askColorIconYCbCr422BigEx = new AskColorIconYCbCr422BigEx((short)0);
            retList.Add(askColorIconYCbCr422BigEx.ToString(), (IMessage)askColorIconYCbCr422BigEx);
            ResponseColorIconYCbCr422Big responseColorIconYCbCr422Big = new ResponseColorIconYCbCr422Big((ushort)0, (ushort)0, (ushort)0, (byte[])null);
            retList.Add(responseColorIconYCbCr422Big.ToString(), (IMessage)responseColorIconYCbCr422Big);
            ExecuteColorIconYCbCr422Big executeColorIconYCbCr422Big = new ExecuteColorIconYCbCr422Big((ushort)0, (ushort)0, (ushort)0, (byte[])null);
            retList.Add(executeColorIconYCbCr422Big.ToString(), (IMessage)executeColorIconYCbCr422Big);
            // Where a type has both a base and an Ex response, both are kept. A frame that fits
            // both by FT, FC and first PD byte resolves to whichever the scan meets first.
            AskConfigValues1To6 askConfigValues1To6 = new AskConfigValues1To6();
            retList.Add(askConfigValues1To6.ToString(), (IMessage)askConfigValues1To6);
            ResponseConfigValues1To6 responseConfigValues1To6 = new ResponseConfigValues1To6((byte)0, (byte)0, (byte)0);
            retList.Add(responseConfigValues1To6.ToString(), (IMessage)responseConfigValues1To6);
            ResponseConfigValues1To6Ex responseConfigValues1To6Ex = new ResponseConfigValues1To6Ex((byte)0, (byte)0, (byte)0, (byte)0);
            retList.Add(responseConfigValues1To6Ex.ToString(), (IMessage)responseConfigValues1To6Ex);
            AskConfigValues7To12 askConfigValues7To12 = new AskConfigValues7To12();
            retList.Add(askConfigValues7To12.ToString(), (IMessage)askConfigValues7To12);
            ResponseConfigValues7To12 responseConfigValues7To12 = new ResponseConfigValues7To12((byte)0, (byte)0, (byte)0);
            retList.Add(responseConfigValues7To12.ToString(), (IMessage)responseConfigValues7To12);
            ResponseConfigValues7To12Ex responseConfigValues7To12Ex = new ResponseConfigValues7To12Ex((byte)0, (byte)0, (byte)0, (byte)0);
            retList.Add(responseConfigValues7To12Ex.ToString(), (IMessage)responseConfigValues7To12Ex);
            AskDate askDate = new AskDate();
            retList.Add(askDate.ToString(), (IMessage)askDate);
            ResponseDate responseDate = new ResponseDate((byte)0, (byte)0, (ushort)0);
            retList.Add(responseDate.ToString(), (IMessage)responseDate);
            ExecuteDate executeDate = new ExecuteDate((byte)0, (byte)0, (ushort)0);
            retList.Add(executeDate.ToString(), (IMessage)executeDate);
            AskDateFormat askDateFormat = new AskDateFormat();
            retList.Add(askDateFormat.ToString(), (IMessage)askDateFormat);
            ResponseDateFormat responseDateFormat = new ResponseDateFormat((byte)0);
            retList.Add(responseDateFormat.ToString(), (IMessage)responseDateFormat);
            ExecuteDateFormat executeDateFormat = new ExecuteDateFormat((byte)0);
            retList.Add(executeDateFormat.ToString(), (IMessage)executeDateFormat);
            AskDefaultLanguage askDefaultLanguage = new AskDefaultLanguage();
            retList.Add(askDefaultLanguage.ToString(), (IMessage)askDefaultLanguage);
            ResponseDefaultLanguage responseDefaultLanguage = new ResponseDefaultLanguage((byte)0);
            retList.Add(responseDefaultLanguage.ToString(), (IMessage)responseDefaultLanguage);
            ExecuteDefaultLanguage executeDefaultLanguage = new ExecuteDefaultLanguage((byte)0);
            retList.Add(executeDefaultLanguage.ToString(), (IMessage)executeDefaultLanguage);
            AskDiagnostic askDiagnostic = new AskDiagnostic();
            retList.Add(askDiagnostic.ToString(), (IMessage)askDiagnostic);
            ResponseDiagnostic responseDiagnostic = new ResponseDiagnostic((byte[])null);
            retList.Add(responseDiagnostic.ToString(), (IMessage)responseDiagnostic);
            ResponseDiagnosticEx responseDiagnosticEx = new ResponseDiagnosticEx((byte)0, (byte[])null);
            retList.Add(responseDiagnosticEx.ToString(), (IMessage)responseDiagnosticEx);
            // Templates built with no arguments are registered the same way; only their key text
            // and their FT, FC and PD fields take part in later lookups.
            ExecuteEndOfCfg executeEndOfCfg = new ExecuteEndOfCfg();
            retList.Add(executeEndOfCfg.ToString(), (IMessage)executeEndOfCfg);
            ExecuteEndOfCfgEx executeEndOfCfgEx = new ExecuteEndOfCfgEx();
            retList.Add(executeEndOfCfgEx.ToString(), (IMessage)executeEndOfCfgEx);
            ExecuteErase executeErase = new ExecuteErase();
            retList.Add(executeErase.ToString(), (IMessage)executeErase);
            ExecuteEraseEx executeEraseEx = new ExecuteEraseEx((byte)0);
            retList.Add(executeEraseEx.ToString(), (IMessage)executeEraseEx);
            ExecuteEraseExx executeEraseExx = new ExecuteEraseExx((byte)0, (ushort)0);
            retList.Add(executeEraseExx.ToString(), (IMessage)executeEraseExx);
            AskFontChar askFontChar = new AskFontChar();
            retList.Add(askFontChar.ToString(), (IMessage)askFontChar);
            ResponseFontChar responseFontChar = new ResponseFontChar((ushort)0, (byte)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(responseFontChar.ToString(), (IMessage)responseFontChar);
            ExecuteFontChar executeFontChar = new ExecuteFontChar((ushort)0, (byte)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(executeFontChar.ToString(), (IMessage)executeFontChar);
            AskFwVersion askFwVersion = new AskFwVersion();
            retList.Add(askFwVersion.ToString(), (IMessage)askFwVersion);
            ResponseFwVersion responseFwVersion = new ResponseFwVersion((byte)0, (byte)0, (byte)0);
            retList.Add(responseFwVersion.ToString(), (IMessage)responseFwVersion);
            ResponseFwVersionEx responseFwVersionEx = new ResponseFwVersionEx((byte)0, (byte)0, (byte)0, (byte)0);
            retList.Add(responseFwVersionEx.ToString(), (IMessage)responseFwVersionEx);
            ExecuteGo2Cfg executeGo2Cfg = new ExecuteGo2Cfg();
            retList.Add(executeGo2Cfg.ToString(), (IMessage)executeGo2Cfg);
            ExecuteGo2CfgEx executeGo2CfgEx = new ExecuteGo2CfgEx();
            retList.Add(executeGo2CfgEx.ToString(), (IMessage)executeGo2CfgEx);
            ExecuteGo2FwUpdate executeGo2FwUpdate = new ExecuteGo2FwUpdate();
            retList.Add(executeGo2FwUpdate.ToString(), (IMessage)executeGo2FwUpdate);
            AskGrayIcon askGrayIcon = new AskGrayIcon();
            retList.Add(askGrayIcon.ToString(), (IMessage)askGrayIcon);
            ResponseGrayIcon responseGrayIcon = new ResponseGrayIcon((ushort)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(responseGrayIcon.ToString(), (IMessage)responseGrayIcon);
            ExecuteGrayIcon executeGrayIcon = new ExecuteGrayIcon((ushort)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(executeGrayIcon.ToString(), (IMessage)executeGrayIcon);
            AskGrayIconBig askGrayIconBig = new AskGrayIconBig();
            retList.Add(askGrayIconBig.ToString(), (IMessage)askGrayIconBig);
            ResponseGrayIconBig responseGrayIconBig = new ResponseGrayIconBig((ushort)0, (ushort)0, (ushort)0, (byte[])null);
            retList.Add(responseGrayIconBig.ToString(), (IMessage)responseGrayIconBig);
            ExecuteGrayIconBig executeGrayIconBig = new ExecuteGrayIconBig((ushort)0, (ushort)0, (ushort)0, (byte[])null);
            retList.Add(executeGrayIconBig.ToString(), (IMessage)executeGrayIconBig);
            AskHwVersion askHwVersion = new AskHwVersion();
            retList.Add(askHwVersion.ToString(), (IMessage)askHwVersion);
            ResponseHwVersion responseHwVersion = new ResponseHwVersion((byte)0, (byte)0, (byte)0);
            retList.Add(responseHwVersion.ToString(), (IMessage)responseHwVersion);
            ResponseHwVersionEx responseHwVersionEx = new ResponseHwVersionEx((byte)0, (byte)0, (byte)0, (byte)0);
            retList.Add(responseHwVersionEx.ToString(), (IMessage)responseHwVersionEx);
            AskID askID = new AskID();
            retList.Add(askID.ToString(), (IMessage)askID);
            ResponseID responseID = new ResponseID((uint)0);
            retList.Add(responseID.ToString(), (IMessage)responseID);
            ResponseIDEx responseIDEx = new ResponseIDEx((byte)0, (uint)0);
            retList.Add(responseIDEx.ToString(), (IMessage)responseIDEx);
            ExecuteID executeID = new ExecuteID((uint)0);
            retList.Add(executeID.ToString(), (IMessage)executeID);
            ExecuteIDEx executeIDEx = new ExecuteIDEx((byte)0, (uint)0);
            retList.Add(executeIDEx.ToString(), (IMessage)executeIDEx);
            AskIsMasterClock askIsMasterClock = new AskIsMasterClock();
            retList.Add(askIsMasterClock.ToString(), (IMessage)askIsMasterClock);
            ResponseIsMasterClock responseIsMasterClock = new ResponseIsMasterClock((byte)0);
            retList.Add(responseIsMasterClock.ToString(), (IMessage)responseIsMasterClock);
            ExecuteIsMasterClock executeIsMasterClock = new ExecuteIsMasterClock((byte)0);
            retList.Add(executeIsMasterClock.ToString(), (IMessage)executeIsMasterClock);
            AskKeyObject askKeyObject = new AskKeyObject();
            retList.Add(askKeyObject.ToString(), (IMessage)askKeyObject);
            AskKeyObjectEx askKeyObjectEx = new AskKeyObjectEx((byte)0);
            retList.Add(askKeyObjectEx.ToString(), (IMessage)askKeyObjectEx);
            ResponseKeyObject responseKeyObject = new ResponseKeyObject((byte)0, (ushort)0);
            retList.Add(responseKeyObject.ToString(), (IMessage)responseKeyObject);
            ResponseKeyObjectEx responseKeyObjectEx = new ResponseKeyObjectEx((byte)0, (byte)0, (byte)0, (ushort)0);
            retList.Add(responseKeyObjectEx.ToString(), (IMessage)responseKeyObjectEx);
            ExecuteKeyObject executeKeyObject = new ExecuteKeyObject((byte)0, (ushort)0);
            retList.Add(executeKeyObject.ToString(), (IMessage)executeKeyObject);
            ExecuteKeyObjectEx executeKeyObjectEx = new ExecuteKeyObjectEx((byte)0, (byte)0, (byte)0, (ushort)0);
            retList.Add(executeKeyObjectEx.ToString(), (IMessage)executeKeyObjectEx);
            AskKeyPar askKeyPar = new AskKeyPar();
            retList.Add(askKeyPar.ToString(), (IMessage)askKeyPar);
            AskKeyParEx askKeyParEx = new AskKeyParEx((byte)0, (byte)0);
            retList.Add(askKeyParEx.ToString(), (IMessage)askKeyParEx);
            ResponseKeyPar responseKeyPar = new ResponseKeyPar((byte)0, (byte)0, (byte)0);
            retList.Add(responseKeyPar.ToString(), (IMessage)responseKeyPar);
            ResponseKeyParEx responseKeyParEx = new ResponseKeyParEx((byte)0, (byte)0, (byte)0, (byte)0);
            retList.Add(responseKeyParEx.ToString(), (IMessage)responseKeyParEx);
            ExecuteKeyPar executeKeyPar = new ExecuteKeyPar((byte)0, (byte)0, (byte)0);
            retList.Add(executeKeyPar.ToString(), (IMessage)executeKeyPar);
            ExecuteKeyParEx executeKeyParEx = new ExecuteKeyParEx((byte)0, (byte)0, (byte)0, (byte)0);
            retList.Add(executeKeyParEx.ToString(), (IMessage)executeKeyParEx);
            AskLangAudioTrack askLangAudioTrack = new AskLangAudioTrack();
            retList.Add(askLangAudioTrack.ToString(), (IMessage)askLangAudioTrack);
            ResponseLangAudioTrack responseLangAudioTrack = new ResponseLangAudioTrack((ushort)0, (byte)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(responseLangAudioTrack.ToString(), (IMessage)responseLangAudioTrack);
            ExecuteLangAudioTrack executeLangAudioTrack = new ExecuteLangAudioTrack((ushort)0, (byte)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(executeLangAudioTrack.ToString(), (IMessage)executeLangAudioTrack);
            AskLanguage askLanguage = new AskLanguage();
            retList.Add(askLanguage.ToString(), (IMessage)askLanguage);
            ResponseLanguage responseLanguage = new ResponseLanguage((byte)0);
            retList.Add(responseLanguage.ToString(), (IMessage)responseLanguage);
            ExecuteLanguage executeLanguage = new ExecuteLanguage((byte)0);
            retList.Add(executeLanguage.ToString(), (IMessage)executeLanguage);
            AskLingGroup askLingGroup = new AskLingGroup();
            retList.Add(askLingGroup.ToString(), (IMessage)askLingGroup);
            ResponseLingGroup responseLingGroup = new ResponseLingGroup((byte)0, (byte)0, (byte)0, (byte)0, (byte)0);
            retList.Add(responseLingGroup.ToString(), (IMessage)responseLingGroup);
            ExecuteLingGroup executeLingGroup = new ExecuteLingGroup((byte)0, (byte)0, (byte)0, (byte)0, (byte)0);
            retList.Add(executeLingGroup.ToString(), (IMessage)executeLingGroup);
            AskMenuVoice askMenuVoice = new AskMenuVoice();
            retList.Add(askMenuVoice.ToString(), (IMessage)askMenuVoice);
            ResponseMenuVoice responseMenuVoice = new ResponseMenuVoice((byte)0, (byte)0, (ushort)0, (ulong)0, (ushort)0, (ushort)0);
            retList.Add(responseMenuVoice.ToString(), (IMessage)responseMenuVoice);
            ExecuteMenuVoice executeMenuVoice = new ExecuteMenuVoice((byte)0, (byte)0, (ushort)0, (ulong)0, (ushort)0, (ushort)0);
            retList.Add(executeMenuVoice.ToString(), (IMessage)executeMenuVoice);
            AskObjectModel askObjectModel = new AskObjectModel();
            retList.Add(askObjectModel.ToString(), (IMessage)askObjectModel);
            ResponseObjectModel responseObjectModel = new ResponseObjectModel((ushort)0, (byte)0);
            retList.Add(responseObjectModel.ToString(), (IMessage)responseObjectModel);
            ResponseObjectModelEx responseObjectModelEx = new ResponseObjectModelEx((byte)0, (ushort)0, (byte)0);
            retList.Add(responseObjectModelEx.ToString(), (IMessage)responseObjectModelEx);
            ExecuteObjectModel executeObjectModel = new ExecuteObjectModel((ushort)0, (byte)0);
            retList.Add(executeObjectModel.ToString(), (IMessage)executeObjectModel);
            ExecuteObjectModelEx executeObjectModelEx = new ExecuteObjectModelEx((byte)0, (ushort)0, (byte)0);
            retList.Add(executeObjectModelEx.ToString(), (IMessage)executeObjectModelEx);
            // The cast to IMessage on each Add only widens the reference for the dictionary's
            // value type; Add keys are still the concrete template's ToString() text.
            ExecuteReboot executeReboot = new ExecuteReboot();
            retList.Add(executeReboot.ToString(), (IMessage)executeReboot);
            ExecuteReset2Default executeReset2Default = new ExecuteReset2Default();
            retList.Add(executeReset2Default.ToString(), (IMessage)executeReset2Default);
            ExecuteReset2DefaultEx executeReset2DefaultEx = new ExecuteReset2DefaultEx();
            retList.Add(executeReset2DefaultEx.ToString(), (IMessage)executeReset2DefaultEx);
            ExecuteResetKO2Default executeResetKO2Default = new ExecuteResetKO2Default();
            retList.Add(executeResetKO2Default.ToString(), (IMessage)executeResetKO2Default);
            ExecuteResetLanguage2Default executeResetLanguage2Default = new ExecuteResetLanguage2Default();
            retList.Add(executeResetLanguage2Default.ToString(), (IMessage)executeResetLanguage2Default);
            AskScsProcVersion askScsProcVersion = new AskScsProcVersion();
            retList.Add(askScsProcVersion.ToString(), (IMessage)askScsProcVersion);
            ResponseScsProcVersion responseScsProcVersion = new ResponseScsProcVersion((byte)0, (byte)0, (byte)0);
            retList.Add(responseScsProcVersion.ToString(), (IMessage)responseScsProcVersion);
            ResponseScsProcVersionEx responseScsProcVersionEx = new ResponseScsProcVersionEx((byte)0, (byte)0, (byte)0, (byte)0);
            retList.Add(responseScsProcVersionEx.ToString(), (IMessage)responseScsProcVersionEx);
            AskSkin askSkin = new AskSkin();
            retList.Add(askSkin.ToString(), (IMessage)askSkin);
            ResponseSkin responseSkin = new ResponseSkin((byte)0, (byte)0, (byte)0, (byte)0);
            retList.Add(responseSkin.ToString(), (IMessage)responseSkin);
            ExecuteSkin executeSkin = new ExecuteSkin((byte)0, (byte)0, (byte)0, (byte)0);
            retList.Add(executeSkin.ToString(), (IMessage)executeSkin);
            ResponseSkinEx responseSkinEx = new ResponseSkinEx((byte)0, (byte)0, (byte)0, (byte)0, (uint)0, (uint)0);
            retList.Add(responseSkinEx.ToString(), (IMessage)responseSkinEx);
            ExecuteSkinEx executeSkinEx = new ExecuteSkinEx((byte)0, (byte)0, (byte)0, (byte)0, (uint)0, (uint)0);
            retList.Add(executeSkinEx.ToString(), (IMessage)executeSkinEx);
            AskState askState = new AskState();
            retList.Add(askState.ToString(), (IMessage)askState);
            ResponseState responseState = new ResponseState((byte)0);
            retList.Add(responseState.ToString(), (IMessage)responseState);
            ExecuteState executeState = new ExecuteState((byte)0);
            retList.Add(executeState.ToString(), (IMessage)executeState);
            AskTextualMessage askTextualMessage = new AskTextualMessage();
            retList.Add(askTextualMessage.ToString(), (IMessage)askTextualMessage);
            AskTextualMessageEx askTextualMessageEx = new AskTextualMessageEx((short)0);
            retList.Add(askTextualMessageEx.ToString(), (IMessage)askTextualMessageEx);
            ResponseTextualMessageEx responseTextualMessageEx = new ResponseTextualMessageEx((ushort)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(responseTextualMessageEx.ToString(), (IMessage)responseTextualMessageEx);
            ExecuteTextualMessage executeTextualMessage = new ExecuteTextualMessage((ushort)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(executeTextualMessage.ToString(), (IMessage)executeTextualMessage);
            ExecuteTextualMessageEx executeTextualMessageEx = new ExecuteTextualMessageEx((ushort)0, (byte)0, (byte)0, (byte[])null);
            retList.Add(executeTextualMessageEx.ToString(), (IMessage)executeTextualMessageEx);
            AskTime askTime = new AskTime();
            retList.Add(askTime.ToString(), (IMessage)askTime);
            ResponseTime responseTime = new ResponseTime((byte)0, (byte)0, (byte)0, (byte)0);
            retList.Add(responseTime.ToString(), (IMessage)responseTime);
            ExecuteTime executeTime = new ExecuteTime((byte)0, (byte)0, (byte)0, (byte)0);
            retList.Add(executeTime.ToString(), (IMessage)executeTime);
            ExecuteTryConnection executeTryConnection = new ExecuteTryConnection();
            retList.Add(executeTryConnection.ToString(), (IMessage)executeTryConnection);
            AskUsedFontDimension askUsedFontDimension = new AskUsedFontDimension();
            retList.Add(askUsedFontDimension.ToString(), (IMessage)askUsedFontDimension);
            ResponseUsedFontDimension responseUsedFontDimension = new ResponseUsedFontDimension((byte)0);
            retList.Add(responseUsedFontDimension.ToString(), (IMessage)responseUsedFontDimension);
            ExecuteUsedFontDimension executeUsedFontDimension = new ExecuteUsedFontDimension((byte)0);
            retList.Add(executeUsedFontDimension.ToString(), (IMessage)executeUsedFontDimension);
            // Message is registered under its own ToString() key like every other type. It is a
            // candidate in the TryParse scan only through its FT, FC and first PD byte.
            Message message = new Message();
            retList.Add(message.ToString(), (IMessage)message);
            AskAllOtherFirmware askAllOtherFirmware = new AskAllOtherFirmware();
            retList.Add(askAllOtherFirmware.ToString(), (IMessage)askAllOtherFirmware);
            AskOtherFirmware askOtherFirmware = new AskOtherFirmware((byte)0);
            retList.Add(askOtherFirmware.ToString(), (IMessage)askOtherFirmware);
            ResponseOtherFirmware responseOtherFirmware = new ResponseOtherFirmware((byte)0, (byte)0, (byte)0, (byte)0);
            retList.Add(responseOtherFirmware.ToString(), (IMessage)responseOtherFirmware);
            ExecuteOtherFirmware executeOtherFirmware = new ExecuteOtherFirmware((byte)0, (byte)0, (byte)0, (byte)0, (uint)0, (byte[])null);
            retList.Add(executeOtherFirmware.ToString(), (IMessage)executeOtherFirmware);
            AskExtMenuVoice askExtMenuVoice = new AskExtMenuVoice();
            retList.Add(askExtMenuVoice.ToString(), (IMessage)askExtMenuVoice);
            AskExtMenuVoiceEx askExtMenuVoiceEx = new AskExtMenuVoiceEx((byte)0, (byte)0);
            retList.Add(askExtMenuVoiceEx.ToString(), (IMessage)askExtMenuVoiceEx);
            ResponseExtMenuVoice responseExtMenuVoice = new ResponseExtMenuVoice((byte)0, (ushort)0, (ushort)0, (double)0, (ushort)0, (ushort)0, (ushort)0, (ushort)0, (ushort)0, (ushort)0, (ushort)0, (ushort)0, (byte)0);
            retList.Add(responseExtMenuVoice.ToString(), (IMessage)responseExtMenuVoice);
            ExecuteExtMenuVoice executeExtMenuVoice = new ExecuteExtMenuVoice((byte)0, (ushort)0, (ushort)0, (double)0, (ushort)0, (ushort)0, (ushort)0, (ushort)0, (ushort)0, (ushort)0, (ushort)0, (ushort)0, (byte)0);
            retList.Add(executeExtMenuVoice.ToString(), (IMessage)executeExtMenuVoice);
            AskAlarmZoneInfo askAlarmZoneInfo = new AskAlarmZoneInfo();
            retList.Add(askAlarmZoneInfo.ToString(), (IMessage)askAlarmZoneInfo);
            // Constructors that take enum arguments are fed a fixed enum member here. TryParse and
            // Register never look at those arguments directly, only at the resulting FT, FC and PD
            // fields.
            ResponseAlarmZoneInfo responseAlarmZoneInfo = new ResponseAlarmZoneInfo((byte)0, (ushort)0, TechnicalTypeEnum.AlarmZone, (byte)0, (ushort)0);
            retList.Add(responseAlarmZoneInfo.ToString(), (IMessage)responseAlarmZoneInfo);
            ExecuteAlarmZoneInfo executeAlarmZoneInfo = new ExecuteAlarmZoneInfo((byte)0, (ushort)0, TechnicalTypeEnum.AlarmZone, (byte)0, (ushort)0);
            retList.Add(executeAlarmZoneInfo.ToString(), (IMessage)executeAlarmZoneInfo);
            AskSDAmbientInfo askSDAmbientInfo = new AskSDAmbientInfo();
            retList.Add(askSDAmbientInfo.ToString(), (IMessage)askSDAmbientInfo);
            ResponseSDAmbientInfo responseSDAmbientInfo = new ResponseSDAmbientInfo((byte)0, (ushort)0, AddressTypeEnum.Unknown, (ushort)0);
            retList.Add(responseSDAmbientInfo.ToString(), (IMessage)responseSDAmbientInfo);
            ExecuteSDAmbientInfo executeSDAmbientInfo = new ExecuteSDAmbientInfo((byte)0, (ushort)0, AddressTypeEnum.Unknown, (ushort)0);
            retList.Add(executeSDAmbientInfo.ToString(), (IMessage)executeSDAmbientInfo);
            AskSDSourceInfo askSDSourceInfo = new AskSDSourceInfo();
            retList.Add(askSDSourceInfo.ToString(), (IMessage)askSDSourceInfo);
            ResponseSDSourceInfo responseSDSourceInfo = new ResponseSDSourceInfo((byte)0, (byte)0, (ushort)0);
            retList.Add(responseSDSourceInfo.ToString(), (IMessage)responseSDSourceInfo);
            ExecuteSDSourceInfo executeSDSourceInfo = new ExecuteSDSourceInfo((byte)0, (byte)0, (ushort)0);
            retList.Add(executeSDSourceInfo.ToString(), (IMessage)executeSDSourceInfo);
            AskThermoInfo askThermoInfo = new AskThermoInfo();
            retList.Add(askThermoInfo.ToString(), (IMessage)askThermoInfo);
            ResponseThermoInfo responseThermoInfo = new ResponseThermoInfo((byte)0, (byte)0, (byte)0, DeviceTypeEnum.None, (ushort)0);
            retList.Add(responseThermoInfo.ToString(), (IMessage)responseThermoInfo);
            ExecuteThermoInfo executeThermoInfo = new ExecuteThermoInfo((byte)0, (byte)0, (byte)0, DeviceTypeEnum.None, (ushort)0);
            retList.Add(executeThermoInfo.ToString(), (IMessage)executeThermoInfo);
            AskHomePageSelection askHomePageSelection = new AskHomePageSelection();
            retList.Add(askHomePageSelection.ToString(), (IMessage)askHomePageSelection);
            ResponseHomePageSelection responseHomePageSelection = new ResponseHomePageSelection((ushort)0);
            retList.Add(responseHomePageSelection.ToString(), (IMessage)responseHomePageSelection);
            ExecuteHomePageSelection executeHomePageSelection = new ExecuteHomePageSelection((ushort)0);
            retList.Add(executeHomePageSelection.ToString(), (IMessage)executeHomePageSelection);
            AskMainPageSelection askMainPageSelection = new AskMainPageSelection();
            retList.Add(askMainPageSelection.ToString(), (IMessage)askMainPageSelection);
            ResponseMainPageSelection responseMainPageSelection = new ResponseMainPageSelection((ushort)0);
            retList.Add(responseMainPageSelection.ToString(), (IMessage)responseMainPageSelection);
            ExecuteMainPageSelection executeMainPageSelection = new ExecuteMainPageSelection((ushort)0);
            retList.Add(executeMainPageSelection.ToString(), (IMessage)executeMainPageSelection);
            AskRingtoneInfo askRingtoneInfo = new AskRingtoneInfo();
            retList.Add(askRingtoneInfo.ToString(), (IMessage)askRingtoneInfo);
            ResponseRingtoneInfo responseRingtoneInfo = new ResponseRingtoneInfo((byte)0, (ushort)0);
            retList.Add(responseRingtoneInfo.ToString(), (IMessage)responseRingtoneInfo);
            ExecuteRingtoneInfo executeRingtoneInfo = new ExecuteRingtoneInfo((byte)0, (ushort)0);
            retList.Add(executeRingtoneInfo.ToString(), (IMessage)executeRingtoneInfo);
            AskContactInfo askContactInfo = new AskContactInfo();
            retList.Add(askContactInfo.ToString(), (IMessage)askContactInfo);
            AskContactInfoEx askContactInfoEx = new AskContactInfoEx();
            retList.Add(askContactInfoEx.ToString(), (IMessage)askContactInfoEx);
            ResponseContactInfo responseContactInfo = new ResponseContactInfo((ushort)0, (ushort)0, (ushort)0, (ushort)0, (byte)0, (byte)0, (byte[])null, (byte)0, (byte)0);
            retList.Add(responseContactInfo.ToString(), (IMessage)responseContactInfo);
            ExecuteContactInfo executeContactInfo = new ExecuteContactInfo((ushort)0, (ushort)0, (ushort)0, (ushort)0, (byte)0, (byte)0, (byte[])null, (byte)0, (byte)0);
            retList.Add(executeContactInfo.ToString(), (IMessage)executeContactInfo);
            AskSettings askSettings = new AskSettings();
            retList.Add(askSettings.ToString(), (IMessage)askSettings);
            ResponseSettings responseSettings = new ResponseSettings((ushort)0);
            retList.Add(responseSettings.ToString(), (IMessage)responseSettings);
            ExecuteSettings executeSettings = new ExecuteSettings((ushort)0);
            retList.Add(executeSettings.ToString(), (IMessage)executeSettings);
            AskSetAmplifierAddress askSetAmplifierAddress = new AskSetAmplifierAddress();
            retList.Add(askSetAmplifierAddress.ToString(), (IMessage)askSetAmplifierAddress);
            ResponseSetAmplifierAddress responseSetAmplifierAddress = new ResponseSetAmplifierAddress((ushort)0);
            retList.Add(responseSetAmplifierAddress.ToString(), (IMessage)responseSetAmplifierAddress);
            ExecuteSetAmplifierAddress executeSetAmplifierAddress = new ExecuteSetAmplifierAddress((ushort)0);
            retList.Add(executeSetAmplifierAddress.ToString(), (IMessage)executeSetAmplifierAddress);
            AskRightToLeftLanguages askRightToLeftLanguages = new AskRightToLeftLanguages();
            retList.Add(askRightToLeftLanguages.ToString(), (IMessage)askRightToLeftLanguages);
            ResponseRightToLeftLanguages responseRightToLeftLanguages = new ResponseRightToLeftLanguages((byte)0);
            retList.Add(responseRightToLeftLanguages.ToString(), (IMessage)responseRightToLeftLanguages);
            ExecuteRightToLeftLanguages executeRightToLeftLanguages = new ExecuteRightToLeftLanguages((byte)0);
            retList.Add(executeRightToLeftLanguages.ToString(), (IMessage)executeRightToLeftLanguages);
            AskTelephoneCountry askTelephoneCountry = new AskTelephoneCountry();
            retList.Add(askTelephoneCountry.ToString(), (IMessage)askTelephoneCountry);
            ResponseTelephoneCountry responseTelephoneCountry = new ResponseTelephoneCountry((ushort)0);
            retList.Add(responseTelephoneCountry.ToString(), (IMessage)responseTelephoneCountry);
            ExecuteTelephoneCountry executeTelephoneCountry = new ExecuteTelephoneCountry((ushort)0);
            retList.Add(executeTelephoneCountry.ToString(), (IMessage)executeTelephoneCountry);
            AskTelephonePrefix askTelephonePrefix = new AskTelephonePrefix();
            retList.Add(askTelephonePrefix.ToString(), (IMessage)askTelephonePrefix);
            ResponseTelephonePrefix responseTelephonePrefix = new ResponseTelephonePrefix((ushort)0, (byte[])null);
            retList.Add(responseTelephonePrefix.ToString(), (IMessage)responseTelephonePrefix);
            ExecuteTelephonePrefix executeTelephonePrefix = new ExecuteTelephonePrefix((ushort)0, (byte[])null);
            retList.Add(executeTelephonePrefix.ToString(), (IMessage)executeTelephonePrefix);
            // This dictionary becomes messageList. Register later adds to this same instance
            // rather than building a new one.
            return retList;
        }

        /// <summary>
        /// Builds the fallback catalog, keyed by FTFC() rather than ToString(). FTFC() is reached
        /// through a MessageSoft reference, so an sf type not deriving from MessageSoft would make
        /// the cast throw during type initialization. TryParse can only find an entry if FTFC()
        /// returns the text it assembles: FT then each FC byte in decimal. For example, FT 2 with
        /// FC {5, 17} gives "2517".
        /// </summary>
        [ComVisible(false)]
        static Dictionary<string, IMessageSoft> InitSoft()
        {
            Dictionary<string, IMessageSoft> retList = new Dictionary<string, IMessageSoft>();

            // Only these two soft templates exist at start. More arrive through Register when it
            // is handed a MessageSoft subclass.
            sfResponseTextualMessage textualMessageContent = new sfResponseTextualMessage((ushort)0, (byte)0, (byte)0, (byte[])null);
            // A repeated FTFC() key here would make Add throw and fail the type initializer,
            // unlike RegisterSoft, which checks first.
            retList.Add(((MessageSoft)textualMessageContent).FTFC(), (IMessageSoft)textualMessageContent);
            sfResponseColorIconYCbCr422Big colorIconYCbCr422BigContent = new sfResponseColorIconYCbCr422Big((ushort)0, (ushort)0, (ushort)0, (byte[])null);
            retList.Add(((MessageSoft)colorIconYCbCr422BigContent).FTFC(), (IMessageSoft)colorIconYCbCr422BigContent);

            return retList;
        }
        #endregion
        #region Methods
        /// <summary>
        /// Test if the input message object is correct and try to register it
        /// </summary>
        /// <param name="message">the input message object hafing to be validated </param>
        /// <returns>true if the message was correct and not already present</returns>
        [ComVisible(false)]
        bool RegisterSoft(IMessageSoft message)
        {
            // RegisterSoft has no access modifier, so it is private, and in this class only
            // Register calls it. Any exception turns into false, including a failed cast to
            // MessageSoft and anything thrown by FTFC(). A false return therefore does not
            // distinguish a duplicate from a message that could not be keyed.
            try
            {
                string ftfc = ((MessageSoft)message).FTFC();
                // The first registration under a key wins; later ones with the same FTFC() text
                // are rejected, not swapped in. Checking first also avoids the ArgumentException
                // that Add would throw.
                if (messageListSoft.ContainsKey(ftfc))
                    return false;
                // Writes into the static messageListSoft, so the new template is visible to
                // TryParse and GetCommandListSoft for every instance, for the rest of the process.
                messageListSoft.Add(ftfc, message);
                return true;
            }
            catch
            {
                // Swallowed exceptions leave messageListSoft unchanged, because Add is the last
                // step that can fail.
                return false;
            }

        }

        /// <summary>
        /// Test if the input message object is correct and try to register it
        /// </summary>
        /// <param name="message">the input message object hafing to be validated </param>
        /// <param name="type">userDefined type of the command</param>
        /// <returns>true if the message was correct and not already present</returns>
        [DispId(1)]
        public bool Register(IMessage message, string type)
        {
            // MessageSoft subclasses go to the soft catalog, and the type argument is ignored for
            // them. Any other message is compared against every entry in CommandsList by the same
            // rules TryParse uses, and is added under type only if none of them matches.
            try
            {
                // IsSubclassOf is false when the runtime type is exactly MessageSoft, so such an
                // instance takes the FT, FC and PD path below. A null message throws
                // NullReferenceException here, which the catch turns into false.
                if (message.GetType().IsSubclassOf(typeof(MessageSoft)))
                    return RegisterSoft((IMessageSoft)message);
                // found becomes true only when all of these hold: FT is equal, both FC arrays are
                // non-null with the same length and equal bytes, and both PD arrays are non-null
                // with equal first bytes. Any other case, including a null FC or PD on either
                // side, counts as no conflict.
                bool found = false;
                foreach (KeyValuePair<string, IMessage> checkMessage in CommandsList)
                {
                    // Entries with a different FT are passed over without touching their FC or PD,
                    // so their contents cannot cause an exception here.
                    if (message.FieldFT == checkMessage.Value.FieldFT)
                    {
                        if (message.FieldFC != null && checkMessage.Value.FieldFC != null)
                        {
                            // FC arrays of different lengths never conflict, even if one is a
                            // prefix of the other. For example, FC {2} and FC {2, 0} are treated
                            // as different.
                            if (message.FieldFC.Length == checkMessage.Value.FieldFC.Length)
                            {
                                bool fcMatch = true;
                                // The loop compares every FC byte and stops at the first
                                // difference. fcMatch stays true only if all positions are equal.
                                for (int i = 0; i < checkMessage.Value.FieldFC.Length; i++)
                                {
                                    if (message.FieldFC[i] != checkMessage.Value.FieldFC[i])
                                    {
                                        fcMatch = false;
                                        break;
                                    }
                                }
                                if (fcMatch)
                                {
                                    // Only the first PD byte is compared, so PD {3} and PD {3, 9}
                                    // conflict. An empty PD array on either side throws
                                    // IndexOutOfRangeException, which the catch converts to false.
                                    if (message.FieldPD != null && checkMessage.Value.FieldPD != null)
                                    {
                                        if (message.FieldPD[0] == checkMessage.Value.FieldPD[0])
                                            found = true;
                                    }
                                }
                                else
                                    found = false;
                            }
                        }
                    }
                    // The scan stops at the first conflicting entry. Because of this break, a
                    // later non-matching entry cannot reset found after it has been set.
                    if (found)
                        break;
                }
                // Example: a message with FT 1, FC {2} and PD {3} conflicts with a catalog entry
                // with FT 1, FC {2} and PD {3, 9}, because only PD[0] is compared, so it is
                // rejected. With PD {4} it passes and is added.
                if (!found)
                {
                    // The key is the caller's type string, not ToString(). If type is already a
                    // key, or is null, Add throws, the catch returns false, and the message is not
                    // stored.
                    messageList.Add(type, message);
                    return true;
                }
                else
                    return false;
            }
            catch
            {
                    return false;
            }
        }
        
        /// <summary>
        /// Try to find a commad described by the correct FT, FC, PD
        /// </summary>
        /// <param name="ft">The FT field</param>
        /// <param name="fc">The FC field</param>
        /// <param name="pd">The PD field</param>
        /// <returns>A copy of the founded message or null if the message description doesn't correspond to a valid message</returns>
        [DispId(2)]
        static public IMessage TryParse(byte ft, byte[] fc, byte[] pd)
        {
            // Two-stage lookup. First comes a linear scan of the fixed catalog comparing FT, the
            // whole FC array and PD[0]. Only if that fails and fc is non-null does a single key
            // lookup run in the soft catalog. The result is null when neither stage matches. found
            // and ret are declared outside the loop so the fallback can see the outcome of the
            // scan.
            bool found = false;
            IMessage ret = null;
            foreach (KeyValuePair<string, IMessage> checkMessage in CommandsList)
            {
                // Catalog entries are checked in dictionary enumeration order, and the first full
                // match ends the scan.
                if (ft == checkMessage.Value.FieldFT)
                {
                    // A null fc never matches any catalog entry, and an entry with a null FieldFC
                    // is never matched.
                    if (fc != null && checkMessage.Value.FieldFC != null)
                    {
                        // fc must have exactly the template's FC length. A longer or shorter array
                        // skips the entry rather than comparing a prefix.
                        if (fc.Length == checkMessage.Value.FieldFC.Length)
                        {
                            bool fcMatch = true;
                            // The loop bound is the template's length, which equals fc.Length at
                            // this point, so fc[i] stays in range.
                            for (int i = 0; i < checkMessage.Value.FieldFC.Length; i++)
                            {
                                if (fc[i] != checkMessage.Value.FieldFC[i])
                                {
                                    fcMatch = false;
                                    break;
                                }
                            }
                            if (fcMatch)
                            {
                                // Once FT and FC match an entry with a non-null FieldPD, pd must
                                // hold at least one byte. An empty pd throws
                                // IndexOutOfRangeException to the caller, since this method has no
                                // catch. A null pd just skips the entry.
                                if (pd != null && checkMessage.Value.FieldPD != null)
                                {
                                    // Only pd[0] picks the template, so trailing bytes play no
                                    // part. For example, ft 1, fc {2} and pd {3, 200} matches a
                                    // template with FT 1, FC {2} and PD {3}.
                                    if (pd[0] == checkMessage.Value.FieldPD[0])
                                        found = true;
                                }
                            }
                            else
                                found = false;
                        }
                    }
                }
                // found is only ever set together with the match, so this takes the entry that
                // just passed all three checks.
                if (found)
                {
                    // Hands back what Clone() gives for the matching template. pd is not passed on
                    // here, unlike the soft path's Clone(pd), so the result comes from the
                    // template alone.
                    ret = checkMessage.Value.Clone();
                    break;
                }
            }
            // The fallback runs only when the scan found nothing and fc is non-null. A null fc
            // with no catalog match returns null.
            if (!found && fc != null)
            {
                // The key is FT followed by each FC byte as decimal text with no separator. For
                // example, ft 16 with fc {1, 2} gives "1612". It only finds entries whose FTFC()
                // produced the same text.
                string ftfc = ft.ToString();
                for (int i = 0; i < fc.Length; i++)
                    ftfc += fc[i].ToString();
                // The check avoids the KeyNotFoundException that the indexer below would throw for
                // a missing key.
                if (messageListSoft.ContainsKey(ftfc))
                {
                    IMessageSoft message = messageListSoft[ftfc];
                    // IsValid judges the whole pd for this soft template. On false, ret stays null
                    // and TryParse returns null, even though the FT and FC key matched.
                    if (message.IsValid(pd))
                        ret = message.Clone(pd);
                }
            }
            return ret;
        }
        
        /// <summary>
        /// Get the list of all the known messages
        /// </summary>
        /// <returns>A list containing all the know commands</returns>
        [DispId(3)]
        public object[] GetCommandList()
        {
            // Copies the catalog into an object[], which COM marshals as an array of variants,
            // unlike the generic dictionary. The elements are the stored template objects
            // themselves, not Clone() results.
            object[] retList = new object[CommandsList.Keys.Count];
            int counter = 0;
            // The array is sized before the loop. The dictionary must not change while it is being
            // read, or the enumeration throws InvalidOperationException.
            foreach (string itemKey in CommandsList.Keys)
            {
                // Looks each value up again by its key; the result is in key enumeration order,
                // one element per entry.
                retList[counter] = CommandsList[itemKey];
                counter++;
            }
            return retList;
        }

        /// <summary>
        /// Same as GetCommandList, but for the soft catalog. It sizes from CommandsListSoft and
        /// iterates messageListSoft, which are the same dictionary, so the count and the number of
        /// items agree.
        /// </summary>
        [DispId(4)]
        public object[] GetCommandListSoft()
        {
            object[] retList = new object[CommandsListSoft.Keys.Count];
            int counter = 0;
            foreach (KeyValuePair<string, IMessageSoft> item in messageListSoft)
            {
                // Stores the soft template references themselves. A caller gets the objects that
                // TryParse later calls IsValid and Clone(pd) on.
                retList[counter] = item.Value;
                counter++;
            }
            // With no soft templates the result would be an empty array, not null; at start
            // InitSoft provides two.
            return retList;
        }

        #endregion
    }
}
