using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using MvvmHelpers;
using Microsoft.Data.Sqlite;
using SelleVex;
using PCL2PlatformLibrary;
using Serilog;

namespace Live.Stand.Core
{
  /// <summary>
  /// Describes the database model and provides the functionality to
  /// access the database.
  /// </summary>
  public class DatabaseModel : ObservableObject
  {
    // We need the database due to we have the all available settings in memory
    //
    // Features:
    // - Default setting handling through reading config variables (from database)
    // - Save and load calories of the user
    //
    public DatabaseModel(ILogger logger = null, string databaseFile = "handset.db")
    {
      this.logger = logger;
      // A failure below is only logged. The object is still created, and DataSource may then be
      // null.
      this.logger?.ForContext(GetType()).Debug("Database file: " + databaseFile);
      try
      {
        IBaseFunctionality platform = new PlatformFetcher().FetchPlatformUnique;
        DataSource = new SqliteConnectionStringBuilder() { DataSource = Path.Combine(platform.UserSpecificAppDir, databaseFile) }.ToString();
        this.logger?.ForContext(GetType()).Debug("Data source: " + DataSource);
        CreateTablesIfNotExist();
      }
      catch (Exception e)
      {
        this.logger?.ForContext(GetType()).Error(e, "Init datasource.");
      }
    } // DatabaseModel

    public bool DataSourceCreated
    {
      get { return dataSourceCreated; }
      set { SetProperty(ref dataSourceCreated, value); }
    }

    public string DataSource { get; }

    /// <summary>
    /// Writes the default settings into database.
    /// </summary>
    /// <param name="isForced">When set to true, settings are updated, otherwise only not existing settings are added to database.</param>
    public void WriteDefaults(bool isForced = false)
    {
      lock (this)
      {
        using (var outerConnection = new SqliteConnection(DataSource))
        {
          outerConnection.Open();
          WriteDefaultSettings(outerConnection, isForced);
        }
      }
    }

    /// <summary>
    /// Reads a specific setting from database.
    /// </summary>
    /// <param name="settingName">The name of the setting to read.</param>
    /// <returns>The value of the setting.</returns>
    public string ReadSetting(string settingName)
    {
      // Rows are matched with LIKE, so '%' and '_' in settingName act as wildcards, and ASCII
      // letters match regardless of case. Only the first matching row is returned.
      lock (this)
      {
        using (var outerConnection = new SqliteConnection(DataSource))
        {
          outerConnection.Open();
          using (var innerCommand = new SqliteCommand("SELECT SETTING FROM tbConfig WHERE CNAME LIKE @CNAME", outerConnection))
          {
            innerCommand.Parameters.AddWithValue("@CNAME", settingName ?? string.Empty);
            // The reader is never disposed, but it is released when its connection is disposed.
            SqliteDataReader reader = innerCommand.ExecuteReader();
            var data = new List<string>();
            while (reader.Read())
            {
              data.Add(reader[0].ToString()); // get value from reader
            }
            // A missing setting gives an empty string rather than null.
            return data.Count > 0 ? data[0] : string.Empty;
          }
        }
      }
    } // ReadSetting

    /// <summary>
    /// Writes the given <paramref name="settingName"/> and <paramref name="value"/> into database.
    /// </summary>
    /// <param name="settingName">Holds the setting name.</param>
    /// <param name="value">Holds the setting value.</param>
    /// <returns>The number of rows changed.</returns>
    public int WriteSetting(string settingName, string value)
    {
      lock (this)
      {
        using (var outerConnection = new SqliteConnection(DataSource))
        {
          outerConnection.Open();
          // This only updates a row that already exists. An unknown setting name changes 0 rows
          // and adds nothing.
          using (var innerCommand = new SqliteCommand("UPDATE tbConfig SET SETTING = @SETTING WHERE CNAME LIKE @CNAME", outerConnection))
          {
            innerCommand.Parameters.AddWithValue("@SETTING", value ?? string.Empty);
            innerCommand.Parameters.AddWithValue("@CNAME", settingName ?? string.Empty);
            return innerCommand.ExecuteNonQuery();
          }
        }
      }
    } // WriteSetting

    /// <summary>
    /// Reads the calories of today.
    /// </summary>
    /// <returns>The calories of today.</returns>
    public double ReadTodayCalories()
    {
      lock (this)
      {
        using (var outerConnection = new SqliteConnection(DataSource))
        {
          outerConnection.Open();
          // The date is formatted with the current culture. This works because the custom
          // yyyy-MM-dd pattern only contains the '-' literal, so it matches the ISO text stored by
          // WriteCalories.
          string querySQL = string.Format("SELECT caloriesCount FROM caloriesStats WHERE entryDate = '{0:yyyy-MM-dd}'", DateTime.Today);
          using (var innerCommand = new SqliteCommand(querySQL, outerConnection))
          {
            double todaysCalories = 0.0d;
            try
            {
              // ExecuteScalar returns null when there is no row for today, and the cast then
              // throws. The catch turns that case into 0.
              todaysCalories = (double)innerCommand.ExecuteScalar();
            }
            catch // query cannot be executed because there is not entry yet for today
            {
              this.logger?.ForContext(GetType()).Debug("No entry found for today.");
            }
            return todaysCalories;
          }
        }
      }
    } // ReadTodayCalories

    /// <summary>
    /// Reads the calories of the last seven days (If today is friday, the first days are the days from monday till thursday, afterwards from last saturday till yesterday).
    /// </summary>
    /// <returns>An array containing the days. The index must be converted to day by using the DayOfWeek enum and sunday.</returns>
    public int[] ReadWeeklyCalories()
    {
      lock (this)
      {
        var weeklyCalories = new int[7];
        // Monday maps to index 0 and Sunday to index 6. The loop only reaches back to this Monday,
        // so later slots stay 0. For example, on a Wednesday the index is 2 and three days are
        // read.
        int firstEntryIndex = (int)DateTime.Today.DayOfWeek - 1;
        firstEntryIndex = firstEntryIndex < 0 ? 6 : firstEntryIndex;
        for (var day = 0; day <= firstEntryIndex; day++)
        {
          using (var outerConnection = new SqliteConnection(DataSource))
          {
            outerConnection.Open();
            string querySQL = string.Format("SELECT caloriesCount FROM caloriesStats WHERE entryDate = '{0:yyyy-MM-dd}'", DateTime.Today.AddDays(-day));
            using (var innerCommand = new SqliteCommand(querySQL, outerConnection))
            {
              int weekday = firstEntryIndex - day;
              int dayCalories = 0;
              try
              {
                // The stored value is truncated to an int, so 12.9 becomes 12.
                dayCalories = (int)(double)innerCommand.ExecuteScalar();
              }
              catch (Exception e) // query cannot be executed because there is no entry yet for today
              {
                this.logger?.ForContext(GetType()).Error(e, $"No entry found for weekday {weekday}.");
              }
              this.logger?.ForContext(GetType()).Debug($"Weekday: {weekday} / Calories: {dayCalories}");
              // Each day is written at its weekday index, counting back from today's slot at
              // firstEntryIndex.
              weeklyCalories[weekday] = dayCalories;
            }
          }
        }
        return weeklyCalories;
      }
    } // ReadWeeklyCalories

    /// <summary>
    /// Reads the calories of the last twelve months (The first entries are January till current month and from previous year till December, if the year is not current year) of current year.
    /// </summary>
    /// <returns>An array containing the months of each. The index must be converted to month by the DateTimeFormat of the current culture.</returns>
    public int[] ReadMonthlyCalories()
    {
      lock (this)
      {
        var monthlyCalories = new int[12];
        int lastMonthIndex = DateTime.Today.Month - 1;
        // Only the months of the current year are read. For example, in March lastMonthIndex is 2,
        // and months 3 to 11 stay 0.
        for (var month = 0; month <= lastMonthIndex; month++)
        {
          var date = DateTime.Today;
          // The date is first moved to the 1st of the month and only then shifted back by months,
          // so days 29 to 31 cannot be clipped. For example, March 31 becomes March 1 and then
          // January 1.
          var firstDayOfMonth = date.AddDays(-date.Day + 1).AddMonths(-month);
          var lastMonthDay = new DateTime(firstDayOfMonth.Year, firstDayOfMonth.Month, DateTime.DaysInMonth(firstDayOfMonth.Year, firstDayOfMonth.Month));
          using (var outerConnection = new SqliteConnection(DataSource))
          {
            outerConnection.Open();
            // TOTAL returns 0.0 instead of NULL when no rows match, so an empty month reads as 0
            // without throwing.
            string querySQL = string.Format("SELECT TOTAL(caloriesCount) FROM caloriesStats WHERE entryDate >= '{0:yyyy-MM-dd}' AND entryDate <= '{1:yyyy-MM-dd}'", firstDayOfMonth, lastMonthDay);
            using (var innerCommand = new SqliteCommand(querySQL, outerConnection))
            {
              int monthCalories = 0;
              try
              {
                monthCalories = (int)(double)innerCommand.ExecuteScalar();
              }
              catch (Exception e) // query cannot be executed because there is no entry yet for today
              {
                this.logger?.ForContext(GetType()).Error(e, $"No entries found for the month {month}.");
              }
              monthlyCalories[lastMonthIndex - month] = monthCalories;
            }
          }
        }
        return monthlyCalories;
      }
    } // ReadMonthlyCalories

    /// <summary>
    /// Writes the <paramref name="calories"/> for today into database.
    /// </summary>
    /// <param name="calories">The calories to insert.</param>
    /// <returns>The number of rows changed.</returns>
    public int WriteCalories(double calories)
    {
      lock (this)
      {
        using (var outerConnection = new SqliteConnection(DataSource))
        {
          outerConnection.Open();
          // INSERT OR REPLACE relies on the UNIQUE entryDate, so the value replaces today's total
          // rather than adding to it. The invariant culture keeps '.' as the decimal separator.
          string insertSQL = string.Format("INSERT OR REPLACE INTO caloriesStats(entryDate, caloriesCount) VALUES('{0:yyyy-MM-dd}', '{1}')", DateTime.Today, calories.ToString(CultureInfo.InvariantCulture));
          using (var innerCommand = new SqliteCommand(insertSQL, outerConnection))
          {
            return innerCommand.ExecuteNonQuery();
          }
        }
      }
    } // WriteCalories

    /// <summary>
    /// Each name is paired with the value at the same index. Arrays of different lengths throw
    /// before anything is added to the command.
    /// </summary>
    public void AddParametersToCommand(SqliteCommand command, string[] columnNames, string[] values)
    {
      if (columnNames.Length == values.Length)
      {
        for (var i = 0; i < columnNames.Length; i++)
        {
          var parameter = new SqliteParameter(columnNames[i], values[i]);
          command.Parameters.Add(parameter);
        }
        command.Prepare();
      }
      else
      {
        throw new FormatException($"Column names ({columnNames.Length}) and values ({values.Length}) do not have the same length.");
      }
    } // AddParametersToCommand

    /// <summary>
    /// Holds the selected connection option.
    /// </summary>
    public static readonly string SelectedConnectionOptionSettingName = "SELECTED_CONNECTION_OPTION";

    /// <summary>
    /// Use height in cm otherwise in inches.
    /// </summary>
    public static readonly string IsHeightInCmSettingName = "IS_HEIGHT_IN_CM";

    /// <summary>
    /// Use position when sitting in cm otherwise in inches.
    /// </summary>
    public static readonly string SitPositionSettingName = "SIT_POSITION";

    /// <summary>
    /// Use position when standing in cm otherwise in inches.
    /// </summary>
    public static readonly string StandPositionSettingName = "STAND_POSITION";

    /// <summary>
    /// Determines the position when actor should be alerted minutely to move.
    /// </summary>
    public static readonly string ThresholdSettingName = "THRESHOLD";

    /// <summary>
    /// Holds the minimum height for all desks.
    /// </summary>
    public static readonly string MinHeightSettingName = "MIN_HEIGHT";

    /// <summary>
    /// Holds the maximum height for all desks.
    /// </summary>
    public static readonly string MaxHeightSettingName = "MAX_HEIGHT";

    /// <summary>
    /// Holds the seating position, when standing.
    /// </summary>
    public static readonly string StandPositionSeatSettingName = "POS_STAND_SEAT";

    /// <summary>
    /// holds the seating position, when sitting.
    /// </summary>
    public static readonly string SitPositionSeatSettingName = "POS_SIT_SEAT";

    /// <summary>
    /// Determines the unit of the actors weight.
    /// This setting is only needed for visual representation.
    /// </summary>
    public static readonly string IsWeightInKgSettingName = "IS_WEIGHT_IN_KG";

    /// <summary>
    /// Holds the weight of the actor.
    /// HINT: weight is stored in lb.
    /// </summary>
    public static readonly string WeightSettingName = "WEIGHT";

    /// <summary>
    /// The configured stand up periods in the hour.
    /// </summary>
    public static readonly string StandUpPerHourSettingName = "STAND_UP_PER_HOUR";

    /// <summary>
    /// The configured time that the actor needs to stay in stand position in the configured period.
    /// It is used for displaying the progress.
    /// </summary>
    public static readonly string StandTimePerHourSettingName = "STAND_TIME_PER_HOUR";

    /// <summary>
    /// The goal of calories the user should burn.
    /// </summary>
    public static readonly string CalorieGoalSettingName = "CALORIE_GOAL";

    /// <summary>
    /// Determines if log is enabled.
    /// </summary>
    public static readonly string IsLoggingEnabledSettingName = "IS_LOGGING_ENABLED";

    /// <summary>
    /// The modifier for the hot key to move desk down.
    /// </summary>
    public static readonly string MoveDownHotKeyModifierSettingName = "MOVE_DOWN_HOT_KEY_MODIFIER";

    /// <summary>
    /// The hot key to move desk down.
    /// </summary>
    public static readonly string MoveDownHotKeySettingName = "MOVE_DOWN_HOT_KEY";

    /// <summary>
    /// The modifier for the hot key to move desk up.
    /// </summary>
    public static readonly string MoveUpHotKeyModifierSettingName = "MOVE_UP_HOT_KEY_MODIFIER";

    /// <summary>
    /// The hot key to move desk up.
    /// </summary>
    public static readonly string MoveUpHotKeySettingName = "MOVE_UP_HOT_KEY";

    /// <summary>
    /// The modifier for the hot key to move desk to sitting position.
    /// </summary>
    public static readonly string MoveToSitPositionHotKeyModifierSettingName = "MOVE_TO_SIT_POSITION_HOT_KEY_MODIFIER";

    /// <summary>
    /// The hot key to move desk to sitting position.
    /// </summary>
    public static readonly string MoveToSitPositionHotKeySettingName = "MOVE_TO_SIT_POSITION_HOT_KEY";

    /// <summary>
    /// The modifier for the hot key to move desk to stand position.
    /// </summary>
    public static readonly string MoveToStandPositionHotKeyModifierSettingName = "MOVE_TO_STAND_POSITION_HOT_KEY_MODIFIER";

    /// <summary>
    /// The hot key to move to stand position.
    /// </summary>
    public static readonly string MoveToStandPositionHotKeySettingName = "MOVE_TO_STAND_POSITION_HOT_KEY";

    /// <summary>
    /// The main window position top value.
    /// STARTUP OPTIONS.
    /// </summary>
    public static readonly string StartPositionTopSettingName = "START_POSITION_TOP";

    /// <summary>
    /// The main window position left value.
    /// STARTUP OPTIONS.
    /// </summary>
    public static readonly string StartPositionLeftSettingName = "START_POSITION_LEFT";

    /// <summary>
    /// The preference if main window is started hidden.
    /// STARTUP OPTIONS.
    /// </summary>
    public static readonly string StartHiddenSettingName = "START_HIDDEN";

    /// <summary>
    /// True if the system should not go to standby while actor is standing.
    /// </summary>
    public static readonly string KeepAwakeSettingName = "ALLOW_STANDBY";

    /// <summary>
    /// True if messages for sit and move should be displayed; otherwise false.
    /// </summary>
    public static readonly string ShowSitStandMessagesSettingName = "SHOW_SIT_STAND_MESSAGES";

    /// <summary>
    /// True if desk move down or up automatically after IDLE_TIME minutes.
    /// </summary>
    public static readonly string AutoMovementSettingName = "AUTOMOVEMENT";

    /// <summary>
    /// Holds the value for idle time. After this idling period, the desk moves the actor back to its sitting or standing position.
    /// </summary>
    public static readonly string IdleTimeSettingName = "IDLE_TIME";

    /// <summary>
    /// Holds the last successfully connected deeSK user email.
    /// </summary>
    public static readonly string DeeskUserEmailSettingName = "DEESK_USER_EMAIL";

    /// <summary>
    /// Holds the last successfully connected deeSK user password.
    /// </summary>
    public static readonly string DeeskUserPasswordSettingName = "DEESK_USER_PASSWORD";

    /// <summary>
    /// Holds the last successfully connected deeSK user instance.
    /// </summary>
    public static readonly string DeeskUserInstanceSettingName = "DEESK_USER_INSTANCE";

    /// <summary>
    /// Determines if the login data should be used automatically.
    /// </summary>
    public static readonly string DeeskAutomaticLoginSettingName = "DEESK_AUTOMATIC_LOGIN";

    /// <summary>
    /// Determines if the first-time login was ignored.
    /// </summary>
    public static readonly string DeeskLoginFirstTimeIgnoredSettingName = "DEESK_LOGIN_FIRST_TIME_IGNORED";

    /// <summary>
    /// Holds the desk serial number, if to use a custom desk for deeSK.
    /// </summary>
    public static readonly string DeeskCustomDeskSerialNumberSettingName = "DEESK_CUSTOM_DESK_SERIAL_NUMBER";

    private bool dataSourceCreated;

    private readonly ILogger logger;

    /// <summary>
    /// Creates all required tables if not exist.
    /// </summary>
    private void CreateTablesIfNotExist()
    {
      lock (this)
      {
        using (var outerConnection = new SqliteConnection(DataSource))
        {
          outerConnection.Open();
          using (SqliteCommand tableCommand = outerConnection.CreateCommand())
          {
            tableCommand.CommandText = "CREATE TABLE IF NOT EXISTS caloriesStats(entryDate DATE UNIQUE, caloriesCount FLOAT);";
            var result = tableCommand.ExecuteNonQuery();
            // ExecuteNonQuery gives 0 for CREATE TABLE both when the table is created and when it
            // already exists, so these branches run on every start.
            if (result == 0)
            {
              this.logger?.ForContext(GetType()).Debug("Table 'caloriesStats' created.");
            }

            tableCommand.CommandText = "CREATE TABLE IF NOT EXISTS tbConfig(CNAME NVARCHAR(100) UNIQUE, SETTING NVARCHAR(100));";
            result = tableCommand.ExecuteNonQuery();
            if (result == 0)
            {
              this.logger?.ForContext(GetType()).Debug("Table 'tbConfig' created.");
              DataSourceCreated = true;
            }
          }
        }

        // Defaults are written with IGNORE here, so values the user has already saved are kept and
        // only missing settings are added.
        WriteDefaults();
      }
    } // CreateTablesIfNotExist

    /// <summary>
    /// Writes the default settings into database.
    /// </summary>
    /// <param name="openConnection">The sqlite connection to use.</param>
    /// <param name="isForced">When set to true, settings are updated, otherwise only not existing settings are added to database.</param>
    private void WriteDefaultSettings(SqliteConnection openConnection, bool isForced = false)
    {
      // REPLACE overwrites every setting with its default, including the saved login data, while
      // IGNORE only fills in missing names.
      string insertConflictPolicy = isForced ? "REPLACE" : "IGNORE";
      using (var innerCommand = new SqliteCommand($"INSERT OR {insertConflictPolicy} INTO tbConfig(CNAME, SETTING) VALUES(@CNAME, @SETTING);", openConnection))
      {
        // The numeric defaults are stored as text, and the height defaults use '.' as the decimal
        // separator.
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { SelectedConnectionOptionSettingName, string.Empty });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { IsHeightInCmSettingName, "True" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { SitPositionSettingName, "32.28" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { StandPositionSettingName, "46.45" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { ThresholdSettingName, "35.4" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { MinHeightSettingName, "20" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { MaxHeightSettingName, "55" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { StandPositionSeatSettingName, string.Empty });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { SitPositionSeatSettingName, string.Empty });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { IsWeightInKgSettingName, "True" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { WeightSettingName, "165" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { StandUpPerHourSettingName, "2" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { IdleTimeSettingName, "5" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { StandTimePerHourSettingName, "20" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { CalorieGoalSettingName, "100" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { IsLoggingEnabledSettingName, "False" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { MoveDownHotKeyModifierSettingName, "6" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { MoveDownHotKeySettingName, "40" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { MoveUpHotKeyModifierSettingName, "6" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { MoveUpHotKeySettingName, "38" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { MoveToSitPositionHotKeyModifierSettingName, "6" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { MoveToSitPositionHotKeySettingName, "34" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { MoveToStandPositionHotKeyModifierSettingName, "6" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { MoveToStandPositionHotKeySettingName, "33" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { StartPositionLeftSettingName, string.Empty });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { StartPositionTopSettingName, string.Empty });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { StartHiddenSettingName, "False" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { KeepAwakeSettingName, "False" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { ShowSitStandMessagesSettingName, "True" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { AutoMovementSettingName, "False" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { DeeskUserEmailSettingName, string.Empty });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { DeeskUserInstanceSettingName, "seldelia" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { DeeskUserPasswordSettingName, string.Empty });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { DeeskAutomaticLoginSettingName, "False" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { DeeskLoginFirstTimeIgnoredSettingName, "True" });
        WriteParameters(innerCommand, new[] { "@CNAME", "@SETTING" }, new[] { DeeskCustomDeskSerialNumberSettingName, "" });
      }
    } // WriteDefaultSettings

    /// <summary>
    /// One command is reused for every setting, so its parameters must be cleared after each run.
    /// Otherwise the next Add would give duplicate parameter names.
    /// </summary>
    private void WriteParameters(SqliteCommand command, string[] columnNames, string[] values)
    {
      AddParametersToCommand(command, columnNames, values);
      command.ExecuteNonQuery();
      command.Parameters.Clear();
    } // WriteParameters
  } // DatabaseModel
} // Live.Stand.Core
