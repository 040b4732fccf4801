/*
 * Central singleton that holds the plug-in's state and does its work. HSPI forwards HomeSeer calls
 * here, and JuiSettingsPages reads and writes the account and polling settings through its
 * properties. Init needs HS set first, because it loads username, password and poll interval from
 * the INI file before logging in to MyQ in the background. A one-shot timer then polls the device
 * list, skips gateways, creates a light or door mapping the first time a serial number is seen,
 * and pushes current values into it. Control requests from HomeSeer are routed to those mappings
 * by the MyQ id stored in each feature's extra data.
 */
using System;
using System.Collections.Generic;
using MyQNet;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HomeSeer.PluginSdk.Logging;
using HomeSeer.PluginSdk.Events;
using HomeSeer.Jui.Views;
using HSPI_HSMyQ.DeviceMappings;

namespace HSPI_HSMyQ
{
  public class Controller
  {
    public const string PLUGIN_ID = "HSMyQ";
    public const string PLUGIN_NAME = "HS MyQ";
    public const string INI_SECTION_LOGGING = "LOGGING";
    public const string INI_SECTION_GENERAL = "GENERAL";

    /// <summary>
    /// Key under which a HomeSeer feature's extra data holds the id that ControlDevice uses to find
    /// its mapping.
    /// </summary>
    public const string ExtraDataMyQIdKey = "myq_id";

    // Create/Update constants
    public const string ExtraDataTypeKey = "type";
    public const string ExtraDataVersionKey = "version";

    // Poll timer constants 
    public const int HighFrequencyPollInterval = 3;

    // *** Singleton Instance ***
    private static Controller s_objSingletonInstance = null;
    private static readonly object s_objLock = new object();
    /// <summary>
    /// Double-checked locking: the outer test skips the lock once the instance exists, and the
    /// inner test stops two threads that both saw null from each creating one.
    /// </summary>
    public static Controller GetInstance()
    {
      if (s_objSingletonInstance == null)
      {
        lock (s_objLock)
        {
          if (s_objSingletonInstance == null)
            s_objSingletonInstance = new Controller();
        }

      }

      return s_objSingletonInstance;
    }

    private string _instance = "";
    private string _iniFile = "HSMyQ.ini";
    /// <summary>
    /// Pages served by GetHtmlFragment and PostBackProc, keyed by page name.
    /// </summary>
    private Dictionary<string, IFeaturePage> _featurePages = new Dictionary<string, IFeaturePage>();
    /// <summary>
    /// Keyed by device serial number and filled only by UpdateMapping during polling, so
    /// ControlDevice finds nothing until a poll has succeeded.
    /// </summary>
    private Dictionary<string, DeviceMapping> _deviceMappings = new Dictionary<string, DeviceMapping>();

    // *** Member Variables ***
    private IHsController _hs;

    private string _username;
    private string _password;

    /// <summary>
    /// One-shot timer that OnPollTimerEvent re-arms after each poll. It is null until
    /// RestartPolling first runs and again after StopPolling, and while it is null ForcePoll does
    /// nothing.
    /// </summary>
    private System.Timers.Timer _pollTimer;
    private int _pollInterval;
    /// <summary>
    /// When true, RestartPolling uses HighFrequencyPollInterval instead of _pollInterval;
    /// _resetPollIntervalTimer clears it.
    /// </summary>
    private bool _highFrequencyPollingMode;
    private System.Timers.Timer _resetPollIntervalTimer;
    /// <summary>
    /// Held for the whole of each poll, so a forced tick and a scheduled tick never update the
    /// mappings at the same time.
    /// </summary>
    private static readonly object s_pollLock = new object();

    private Controller() { } // constructor called only by GetInstance()

    // *** Exposed Access ***
    public JuiSettingsPages SettingsPages { get; protected set; }
    public MyQClient MyQClient { get; private set; }

    public IHsController HS
    {
      get { return _hs; }
      set { _hs = value; }
    }

    public string Instance
    {
      get { return _instance; }
      // Changing the instance renames the INI file to HSMyQ_ plus the instance passed through
      // Utils.RemoveNonAlphanum, so it has to be set before Init reads settings. An empty value
      // keeps the current name.
      set { 
        _instance = value;
        if (_instance != "")
          _iniFile = "HSMyQ_" + Utils.RemoveNonAlphanum(_instance) + ".ini";
      }
    }

    public string IniFile
    {
      get { return _iniFile; }
    }

    public int PollInterval
    {
      get { return _pollInterval; }
      set { 
        // Values under 5 seconds are dropped without saving or error. An accepted value is saved
        // to the INI file and, if a timer exists, applied at once by restarting it; otherwise it
        // takes effect when polling next starts.
        if (value >= 5)
        {
          _pollInterval = value;
          _hs.SaveINISetting(Controller.INI_SECTION_GENERAL, "poll_interval", _pollInterval.ToString(), this.IniFile);
          if (_pollTimer != null)
          {
            if (_pollInterval > 0)
              RestartPolling();
            else
              StopPolling();
          }
        }
      }
    }

    public string Username
    {
      get { return _username; }
      set
      {
        _username = value;
        // Saved on every set, even when unchanged; JuiSettingsPages compares old and new values to
        // decide whether to reset the client.
        _hs.SaveINISetting(Controller.INI_SECTION_GENERAL, "username", _username, this.IniFile);
      }
    }

    public string Password
    {
      get { return _password; }
      set
      {
        _password = value;
        // Saved on every set, the same way as Username.
        _hs.SaveINISetting(Controller.INI_SECTION_GENERAL, "password", _password, this.IniFile);
      }
    }

    #region "HS Plug-in Framework"

    /// <summary>
    /// Returns an empty string on success or the exception text on failure. A poll_interval that is
    /// not a number makes Convert.ToInt32 throw, so the catch runs before the settings pages are
    /// created.
    /// </summary>
    public string Init()
    {
      string sRet = "";
      try
      {
        Logger.Init();

        Logger.LogInfo("{0} version {1}", PLUGIN_ID, System.Reflection.Assembly.GetEntryAssembly().GetName().Version);

        _username = _hs.GetINISetting(Controller.INI_SECTION_GENERAL, "username", "", this.IniFile);
        _password = _hs.GetINISetting(Controller.INI_SECTION_GENERAL, "password", "", this.IniFile);
        // Defaults to 30 when the key is missing. This bypasses the PollInterval setter, so its
        // minimum of 5 is not enforced here.
        _pollInterval = Convert.ToInt32(_hs.GetINISetting(Controller.INI_SECTION_GENERAL, "poll_interval", "30", this.IniFile));

        SettingsPages = new JuiSettingsPages();

        // Runs in the background so Init does not wait on the network. If InitClient fails or
        // credentials are blank, no timer exists and ForcePoll(10) does nothing; otherwise the
        // first poll comes about 10 ms later instead of after a full interval.
        System.Threading.Tasks.Task.Run(async () =>
        {
            await InitClient();
            ForcePoll(10);
        });

        Logger.LogDebug("Initialized");
      }
      catch (Exception ex)
      {
        sRet = ex.ToString();

        Logger.LogError(ex.Message);
        Logger.LogDebug(ex.ToString());
      }
      return sRet;
    }

    /// <summary>
    /// Clears the page registry, shuts the logger and drops the HomeSeer reference; the poll timer
    /// and the client are left as they are.
    /// </summary>
    public void Shutdown()
    {
      try
      {
          Logger.LogInfo("Shutting Down plug-in");

          _featurePages.Clear();
          Logger.Shut();
          _hs = null;
      }
      catch (Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogDebug(ex.ToString());
      }
    }

    /// <summary>
    /// With noMenuLink, the page is kept for fragment and postback routing without a HomeSeer menu
    /// link. A name that is already registered is ignored, so the first page with that name stays.
    /// </summary>
    private void RegisterFeaturePage(IFeaturePage page, bool noMenuLink = false)
    {
      if (!_featurePages.ContainsKey(page.Name))
      {
        if (!noMenuLink)
          HS.RegisterFeaturePage(PLUGIN_ID, page.Name, page.Title);
        _featurePages.Add(page.Name, page);
      }
    }

    private void UnregisterFeaturePage(IFeaturePage page)
    {
      if (_featurePages.Remove(page.Name))
        HS.UnregisterFeaturePage(PLUGIN_ID, page.Name);
    }

    public SettingsCollection GetJuiSettingsPages()
    {
        return SettingsPages.GetPages();
    }

    public bool SaveJuiSettingsPage(Page pageDelta)
    {
        return SettingsPages.SavePage(pageDelta);
    }
    
    public PluginStatus GetPluginstatus()
    {
      // If either credential is missing, the status is informational and points to the settings
      // page. Otherwise it is Ok, whether or not the MyQ login worked.
      if (string.IsNullOrEmpty(_username) || string.IsNullOrEmpty(_password))
        return PluginStatus.Info("Go to the <a href='/HSMyQ'>\"Settings\" page</a> for initial setup");
      return PluginStatus.Ok();
    }

    public void ControlDevice(ControlEvent cc)
    {
      try
      {
        // Looks up the id from the target feature's extra data among the mappings built by
        // polling; an id that is not found is only logged.
        string myqId = Utils.GetExtraData(cc.TargetRef, Controller.ExtraDataMyQIdKey);
        if (_deviceMappings.ContainsKey(myqId))
        {
          _deviceMappings[myqId].ControlDevice(cc);
        }
        else
        {
          Logger.LogError("Cannot find device mapping for Id={0} in feature {1}", myqId, cc.TargetRef);
        }
      }
      catch (Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogDebug(ex.ToString());
      }
    }

    /// <summary>
    /// An unknown page returns an error string, but an exception returns an empty string, unlike
    /// PostBackProc, which returns the message.
    /// </summary>
    public string GetHtmlFragment(string page, string fragment)
    {
      string sRet = "";
      try
      {
        Logger.LogDebug("GetHtmlFragment page={0}, fragment={1}", page, fragment);
        if (_featurePages.ContainsKey(page))
        {
          sRet = _featurePages[page].GetHtmlFragment(fragment);
        }
        else
        {
          sRet = "error: unknown page " + page;
        }
      }
      catch (Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogDebug(ex.ToString());
      }
      return sRet;
    }

    public string PostBackProc(string page, string data, string user, int userRights)
    {
      string sRet = "";
      try
      {
        Logger.LogDebug("PostBackProc page={0}, data={1}", page, data);
        if (_featurePages.ContainsKey(page))
        {
          sRet = _featurePages[page].PostBackProc(data, user, userRights);
        }
        else
        {
          sRet = "error: unknown page " + page;
        }
        
      }
      catch (Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogDebug(ex.ToString());
        sRet = "error: " + ex.Message;
      }
      return sRet;
    }

    public string GetJuiDeviceConfigPage(int deviceRef)
    {
      string sRet = "";
      try
      {
        string myqId = Utils.GetExtraData(deviceRef, Controller.ExtraDataMyQIdKey);
      }
      catch (Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogDebug(ex.ToString());
      }
      return sRet;
    }

    public bool OnJuiConfigPageChange(Page deviceConfigPage, int deviceRef)
    {
      bool bRet = false;
      try
      {
        string myqId = Utils.GetExtraData(deviceRef, Controller.ExtraDataMyQIdKey);
      }
      catch (Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogDebug(ex.ToString());
      }
      return bRet;
    }

    #endregion

    /// <summary>
    /// The first time a serial number appears, this builds a LightMapping when IsLamp is true and a
    /// DoorMapping otherwise, and creates or updates its HomeSeer device before storing it. Every
    /// call, new device or not, then passes the data to UpdateFeatureValues. Exceptions are caught
    /// here so one failing device does not stop the rest of the poll loop.
    /// </summary>
    private void UpdateMapping(Device device)
    {
      try
      {
        if (device != null)
        {
          DeviceMapping mapping;
          if (_deviceMappings.ContainsKey(device.SerialNmuber))
          {
            mapping = _deviceMappings[device.SerialNmuber];
          }
          else
          {
            if (device.IsLamp())
            {
              mapping = new LightMapping(device.SerialNmuber, device.Name);
            }
            else
            {
              mapping = new DoorMapping(device.SerialNmuber, device.Name);
            }
            mapping.CreateUpdateHsDevice(false);
            _deviceMappings.Add(device.SerialNmuber, mapping);
          }
          mapping.UpdateFeatureValues(device);
        }
      }
      catch (Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogDebug(ex.ToString());
      }
    }

    /// <summary>
    /// Returns false without creating a client when the username or password is blank. Otherwise it
    /// builds a new client, authenticates, loads account info and only then starts polling. A
    /// failure at any step is logged, returns false and leaves polling unstarted.
    /// </summary>
    public async System.Threading.Tasks.Task<bool> InitClient()
    {
        bool ok = false;
        try
        {
            if (String.IsNullOrWhiteSpace(_username) || String.IsNullOrWhiteSpace(_password))
            {
                return false;
            }
            // Passed as a function so the client reads the current log levels each time it calls
            // it. It returns true while either the screen level or the file level is at or below
            // Debug.
            Func<bool> enableTrace = () => (Logger.FileLogLevel <= ELogType.Debug) || (Logger.LogLevel <= ELogType.Debug);
            this.MyQClient = new MyQNet.MyQClient(Logger.LogDebug, enableTrace);
            await MyQClient.AuthenticateAsync(_username, _password);
            await MyQClient.GetAccountInfoAsync();
            RestartPolling();
            ok = true;
        }
        catch (Exception ex)
        {
            Logger.LogError(ex.Message);
            Logger.LogDebug(ex.ToString());
        }
        return ok;
    }

    /// <summary>
    /// StopPolling also discards the timer, so a later InitClient builds a fresh one.
    /// </summary>
    public void ShutClient()
    {
        try
        {
            StopPolling();
            this.MyQClient = null;
        }
        catch (Exception ex)
        {
            Logger.LogError(ex.Message);
            Logger.LogDebug(ex.ToString());
        }
    }
    /// <summary>
    /// The returned task completes when the new login attempt does.
    /// </summary>
    public System.Threading.Tasks.Task<bool> ResetClient()
    {
      ShutClient();
      return InitClient();
    }

    /// <summary>
    /// Shortens the pending wait to delayMs; after that tick, OnPollTimerEvent restores the normal
    /// interval. For example, ForcePoll(10) with a 30 s setting polls in about 10 ms, then every 30
    /// s.
    /// </summary>
    public void ForcePoll(int delayMs)
    {
      if (_pollTimer != null)
      {
        _pollTimer.Interval = delayMs;
        _pollTimer.Start();
      }
    }

    private void RestartPolling()
    {
      if (_pollTimer == null)
      {
        _pollTimer = new System.Timers.Timer();
        _pollTimer.AutoReset = false;
        _pollTimer.Elapsed += new System.Timers.ElapsedEventHandler(OnPollTimerEvent);
      }

      // Converts seconds to milliseconds: a 30 s setting gives 30000 ms, and high frequency mode
      // gives 3000 ms.
      int interval = (_highFrequencyPollingMode ? HighFrequencyPollInterval : _pollInterval) * 1000;
      if(interval > 0)
      {
        _pollTimer.Interval = interval;
        _pollTimer.Start();
      }
    }

    private void StopPolling()
    {
      if (_pollTimer != null)
      {
        _pollTimer.Stop();
        _pollTimer = null;
      }
    }

    /// <summary>
    /// Fetches all devices synchronously under s_pollLock and updates each non-gateway device; a
    /// null response or a null list is skipped. The finally block re-arms the one-shot timer even
    /// after an exception, so a failed poll is retried at the next interval and polling does not
    /// end.
    /// </summary>
    private void OnPollTimerEvent(object sender, System.Timers.ElapsedEventArgs e)
    {
      try
      {
        lock (s_pollLock)
        {
          DevicesResponse dr = this.MyQClient.GetDevices();
          if (dr != null)
          {
            if (dr.devices != null)
            {
              foreach (MyQNet.Device device in dr.devices)
              {
                if (!device.IsGateway())
                {
                  UpdateMapping(device);
                }
              }
            }
          }
        }
      }
      catch (Exception ex)
      {
        Logger.LogError(ex.ToString());
      }
      finally
      {
        RestartPolling();
      }
    
    }

    /// <summary>
    /// Switches to the 3 s interval for about 20 s. The flag is read only when RestartPolling runs,
    /// so a tick that is already scheduled keeps its delay. Calling this again before expiry
    /// restarts the 20 s window, because setting Interval on a running System.Timers.Timer restarts
    /// its count.
    /// </summary>
    public void SetHighFrequencyPolling()
    {
      Logger.LogDebug("Setting high frequency polling");
      _highFrequencyPollingMode = true;

      if (_resetPollIntervalTimer == null)
      {
        _resetPollIntervalTimer = new System.Timers.Timer();
        _resetPollIntervalTimer.AutoReset = false;
        _resetPollIntervalTimer.Elapsed += new System.Timers.ElapsedEventHandler((object sender, System.Timers.ElapsedEventArgs e) =>
        {
          _highFrequencyPollingMode = false;
        });
      }
      _resetPollIntervalTimer.Interval = 20000;
      _resetPollIntervalTimer.Start();
    }
  }
}
