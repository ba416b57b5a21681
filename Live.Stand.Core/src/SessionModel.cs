using System;
using System.ComponentModel;
using System.Globalization;
using System.Threading;
using Live.Stand.Hardware.Devices.Interfaces;
using MvvmHelpers;
using Serilog;

namespace Live.Stand.Core
{
  /// <summary>
  /// The sit-stand session on the connected desk. The desk stands while its height is above
  /// Threshold (inch). Each position starts a period of TimeToNextProposedPositionChange; when it is
  /// over, PeriodIsOver is raised if the sit-stand messages are on. Calories count while standing.
  /// The session pauses while the user is idle longer than IdleTime or the Windows session is off.
  /// </summary>
  public class SessionModel : ObservableObject
  {
    /// <summary>
    /// The device may be null (none yet): the session then counts sitting.
    /// </summary>
    public SessionModel(DatabaseModel databaseModel, IAdapterDevice adapterDevice, ILogger logger = null)
    {
      this.databaseModel = databaseModel;
      this.adapterDevice = adapterDevice;
      this.logger = logger;
      float.TryParse(databaseModel.ReadSetting(DatabaseModel.ThresholdSettingName), NumberStyles.Float, CultureInfo.InvariantCulture, out threshold);
      weight = ReadIntSetting(DatabaseModel.WeightSettingName);
      standUpPerHour = ReadIntSetting(DatabaseModel.StandUpPerHourSettingName);
      standTimePerHour = ReadIntSetting(DatabaseModel.StandTimePerHourSettingName);
      idleTime = ReadIntSetting(DatabaseModel.IdleTimeSettingName);
      burnedCalories = databaseModel.ReadTodayCalories();
      caloriesDay = DateTime.Today;

      if (adapterDevice != null)
      {
        adapterDevice.PropertyChanged += AdapterDeviceOnPropertyChanged;
      }

      isStanding = IsAboveThreshold();
      StartPeriod();
      tickTimer = new Timer(state => Tick(), null, TickInterval, TickInterval);
    } // SessionModel

    /// <summary>
    /// Raised when the period of the current position is over and the sit-stand messages are on.
    /// </summary>
    public event EventHandler PeriodIsOver;

    /// <summary>
    /// The height in inch above which the desk counts as standing.
    /// </summary>
    public float Threshold
    {
      get { return threshold; }
      set
      {
        databaseModel.WriteSetting(DatabaseModel.ThresholdSettingName, value.ToString(CultureInfo.InvariantCulture));
        SetProperty(ref threshold, value);
        UpdatePosition();
      }
    }

    /// <summary>
    /// The user's weight in lb.
    /// </summary>
    public int Weight
    {
      get { return weight; }
      set
      {
        databaseModel.WriteSetting(DatabaseModel.WeightSettingName, value.ToString());
        SetProperty(ref weight, value, onChanged: () => OnPropertyChanged(nameof(CalorieConsumptionPerMinute)));
      }
    }

    public int StandUpPerHour
    {
      get { return standUpPerHour; }
      set
      {
        databaseModel.WriteSetting(DatabaseModel.StandUpPerHourSettingName, value.ToString());
        SetProperty(ref standUpPerHour, value, onChanged: StartPeriod);
      }
    }

    /// <summary>
    /// Minutes per hour to stand.
    /// </summary>
    public int StandTimePerHour
    {
      get { return standTimePerHour; }
      set
      {
        databaseModel.WriteSetting(DatabaseModel.StandTimePerHourSettingName, value.ToString());
        SetProperty(ref standTimePerHour, value, onChanged: StartPeriod);
      }
    }

    /// <summary>
    /// Minutes without input after which the user counts as away: the session pauses and, with
    /// the AUTOMOVEMENT setting on, the desk moves to the proposed sit or stand position.
    /// </summary>
    public int IdleTime
    {
      get { return idleTime; }
      set
      {
        databaseModel.WriteSetting(DatabaseModel.IdleTimeSettingName, value.ToString());
        SetProperty(ref idleTime, value);
      }
    }

    /// <summary>
    /// What standing burns beyond sitting: about one MET, and one MET is 3.5 ml oxygen per kg and
    /// minute, 1 l oxygen about 5 kcal. 165 lb (75 kg) give 1.31 kcal per minute.
    /// </summary>
    public double CalorieConsumptionPerMinute
    {
      get { return weight / 2.2 * 3.5 / 200; }
    }

    /// <summary>
    /// Today's burned calories, saved as they grow.
    /// </summary>
    public double BurnedCalories
    {
      get { return burnedCalories; }
      private set { SetProperty(ref burnedCalories, value); }
    }

    /// <summary>
    /// True while sitting: the session waits for the user to stand up.
    /// </summary>
    public bool IsWaitingForStandUp
    {
      get { return !isStanding; }
    }

    /// <summary>
    /// The period of the current position: the stand time split over the stand-ups while
    /// standing, the rest of the hour split likewise while sitting. Zero without stand-ups.
    /// </summary>
    public TimeSpan TimeToNextProposedPositionChange
    {
      get
      {
        if (standUpPerHour <= 0)
        {
          return TimeSpan.Zero;
        }

        var minutes = Math.Max(0, Math.Min(60, standTimePerHour));
        return TimeSpan.FromMinutes((isStanding ? minutes : 60 - minutes) / (double)standUpPerHour);
      }
    }

    /// <summary>
    /// Time in the current position, pauses left out; it grows past the period (overtime).
    /// </summary>
    public TimeSpan TimeSinceLastPositionChange
    {
      get { return positionTimer.ElapsedTime; }
    }

    /// <summary>
    /// Time of the current period, pauses left out; it stops when the period is over.
    /// </summary>
    public TimeSpan ElapsedWaitTime
    {
      get { return periodTimer.ElapsedTime; }
    }

    /// <summary>
    /// Set while Windows is locked or its session ends; the session pauses.
    /// </summary>
    public bool WindowsSessionIsOff
    {
      get { return windowsSessionIsOff; }
      set
      {
        windowsSessionIsOff = value;
        UpdatePause();
      }
    }

    /// <summary>
    /// Takes the time since the user's last input.
    /// </summary>
    public void UpdateIdleTime(TimeSpan idle)
    {
      var isIdle = idle > TimeSpan.FromMinutes(idleTime);
      if (isIdle == userIsIdle)
      {
        return;
      }

      userIsIdle = isIdle;
      UpdatePause();
      if (isIdle && adapterDevice != null && adapterDevice.IsConnected && databaseModel.ReadSetting(DatabaseModel.AutoMovementSettingName) == "True")
      {
        try
        {
          // Memory slot 1 is the stand position, slot 0 the sit position.
          adapterDevice.MoveToMemoryPosition(IsWaitingForStandUp ? 1 : 0);
        }
        catch (Exception e)
        {
          this.logger?.ForContext(GetType()).Error(e, "Automatic movement.");
        }
      }
    } // UpdateIdleTime

    /// <summary>
    /// Ends the session: no more ticks, periods or messages.
    /// </summary>
    public void Stop()
    {
      tickTimer.Dispose();
      positionTimer.Cancel();
      periodTimer.Cancel();
      if (adapterDevice != null)
      {
        adapterDevice.PropertyChanged -= AdapterDeviceOnPropertyChanged;
      }
    } // Stop

    private static readonly TimeSpan TickInterval = TimeSpan.FromSeconds(1);

    private readonly IAdapterDevice adapterDevice;
    private readonly DatabaseModel databaseModel;
    private readonly ILogger logger;
    private readonly Timer tickTimer;
    private double burnedCalories;
    private DateTime caloriesDay;
    private int idleTime;
    private bool isStanding;
    private CountdownTimer periodTimer;
    private CountdownTimer positionTimer;
    private int standTimePerHour;
    private int standUpPerHour;
    private float threshold;
    private bool userIsIdle;
    private int weight;
    private bool windowsSessionIsOff;

    private int ReadIntSetting(string settingName)
    {
      int.TryParse(databaseModel.ReadSetting(settingName), out var value);
      return value;
    }

    private bool IsAboveThreshold()
    {
      return adapterDevice != null && adapterDevice.IsConnected && adapterDevice.HeightInInch > threshold;
    }

    private void AdapterDeviceOnPropertyChanged(object sender, PropertyChangedEventArgs eventArgs)
    {
      if (eventArgs.PropertyName == nameof(IAdapterDevice.HeightInInch) || eventArgs.PropertyName == nameof(IAdapterDevice.IsConnected))
      {
        UpdatePosition();
      }
    }

    /// <summary>
    /// A change between sitting and standing starts the new position's period.
    /// </summary>
    private void UpdatePosition()
    {
      if (IsAboveThreshold() == isStanding)
      {
        return;
      }

      isStanding = !isStanding;
      this.logger?.ForContext(GetType()).Debug(isStanding ? "Standing" : "Sitting");
      StartPeriod();
      OnPropertyChanged(nameof(IsWaitingForStandUp));
    }

    /// <summary>
    /// Restarts the position's time and its period; a zero period has no end and no message.
    /// </summary>
    private void StartPeriod()
    {
      positionTimer?.Cancel();
      periodTimer?.Cancel();
      var period = TimeToNextProposedPositionChange;
      positionTimer = new CountdownTimer(Timeout.InfiniteTimeSpan);
      periodTimer = new CountdownTimer(period == TimeSpan.Zero ? Timeout.InfiniteTimeSpan : period, OnPeriodFinished);
      UpdatePause();
      OnPropertyChanged(nameof(TimeToNextProposedPositionChange));
      OnPropertyChanged(nameof(TimeSinceLastPositionChange));
    }

    private void OnPeriodFinished(CountdownTimer timer)
    {
      if (timer.IsCanceled || databaseModel.ReadSetting(DatabaseModel.ShowSitStandMessagesSettingName) != "True")
      {
        return;
      }

      PeriodIsOver?.Invoke(this, EventArgs.Empty);
    }

    private void UpdatePause()
    {
      if (userIsIdle || windowsSessionIsOff)
      {
        positionTimer.Pause();
        periodTimer.Pause();
      }
      else
      {
        positionTimer.Resume();
        periodTimer.Resume();
      }
    }

    /// <summary>
    /// Every second: standing adds its calories (a new day starts from zero) and the time moves on.
    /// </summary>
    private void Tick()
    {
      if (caloriesDay != DateTime.Today)
      {
        caloriesDay = DateTime.Today;
        BurnedCalories = 0;
      }

      if (isStanding && !userIsIdle && !windowsSessionIsOff)
      {
        BurnedCalories += CalorieConsumptionPerMinute * TickInterval.TotalMinutes;
        databaseModel.WriteCalories(BurnedCalories);
      }

      OnPropertyChanged(nameof(TimeSinceLastPositionChange));
    }
  } // SessionModel
} // Live.Stand.Core
