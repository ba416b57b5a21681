/*
 * Exposes calorie statistics for a view: burned calories, the daily goal, weekly and monthly
 * totals, and a rounded maximum for progress bars. Every model is read through MainWindowViewModel
 * at the moment of use. Its PropertyChanged is watched so that a SettingsViewModel or SessionModel
 * set after construction still gets subscribed. A change of the day goal or of burned calories
 * reloads both arrays from the database, notifies the computed properties and recalculates the
 * maximum for the current WeekMode. Other session property names are re-raised unchanged.
 */
using System.Linq;
using Live.Stand.Common;
using Live.Stand.Core;

namespace Live.Stand.ViewModel.ViewModels
{
    public class StatsViewModel : InpcBaseClass
    {
        private readonly MainWindowViewModel mainWindowViewModel;
        /// <summary>
        /// Default of 50 applies until the first calculation replaces it.
        /// </summary>
        private int maxProgressBarValue = 50;
        private int[] monthlyCalories = new int[12];
        private int[] weeklyCalories = new int[7];
        private bool weekMode = true;

        /// <summary>
        /// Creates a private MainWindowViewModel, so the stats follow only that instance and not
        /// one shared with other view models.
        /// </summary>
        public StatsViewModel() : this(new MainWindowViewModel())
        {
        }

        public StatsViewModel(MainWindowViewModel mainWindowViewModel)
        {
            this.mainWindowViewModel = mainWindowViewModel;

            this.mainWindowViewModel.PropertyChanged += MainWindowViewModelOnPropertyChanged;

            // Settings and session may still be null here, in which case they are hooked when the
            // main view model reports them.
            if (SettingsViewModel != null)
                SettingsViewModel.PropertyChanged += SettingsViewModelOnPropertyChanged;

            if (SessionModel != null)
                SessionModel.PropertyChanged += SessionModelOnPropertyChanged;
        }

        /**************************** INTERNAL PROPERTIES ****************************/

        private DatabaseModel DatabaseModel => mainWindowViewModel.DatabaseModel;

        private SessionModel SessionModel => mainWindowViewModel.SessionModel;

        private SettingsViewModel SettingsViewModel => mainWindowViewModel.SettingsViewModel;

        /**************************** EXTERNAL PROPERTIES ****************************/

        public double BurnedCalories => SessionModel?.BurnedCalories ?? 0;

        public double CalorieDayGoal => mainWindowViewModel.CalorieDayGoal;

        public bool WeekMode
        {
            get => weekMode;
            set
            {
                if (value == weekMode)
                    return;

                weekMode = value;
                RaisePropertyChanged();

                // Switching mode only recomputes the maximum from the other array already held;
                // nothing is reloaded.
                CalculateMaxProgressBarValue();
            }
        }

        public int MaxProgressBarValue
        {
            get => maxProgressBarValue;
            private set
            {
                if (value == maxProgressBarValue)
                    return;

                maxProgressBarValue = value;
                RaisePropertyChanged();
            }
        }

        public int[] WeeklyCalories
        {
            get => weeklyCalories;
            private set
            {
                // Reference comparison, so a freshly read array always notifies even when its
                // contents are equal.
                if (value == weeklyCalories)
                    return;

                weeklyCalories = value;
                RaisePropertyChanged();
            }
        }

        public int[] MonthlyCalories
        {
            get => monthlyCalories;
            private set
            {
                // Compares against the getter, which returns the same field as the other setters
                // use.
                if (value == MonthlyCalories)
                    return;

                monthlyCalories = value;
                RaisePropertyChanged();
            }
        }

        /**************************** BASIC FUNCTIONALITIES ****************************/

        private void MainWindowViewModelOnPropertyChanged(object sender,
            System.ComponentModel.PropertyChangedEventArgs eventArgs)
        {
            switch (eventArgs.PropertyName)
            {
                case nameof(MainWindowViewModel.SettingsViewModel):
                    // Null instances are ignored; a later non-null assignment triggers this case
                    // again.
                    if (SettingsViewModel != null)
                        SettingsViewModel.PropertyChanged += SettingsViewModelOnPropertyChanged;
                    break;
                case nameof(MainWindowViewModel.SessionModel):
                    if (SessionModel != null)
                        SessionModel.PropertyChanged += SessionModelOnPropertyChanged;
                    break;
            }
        }

        private void SettingsViewModelOnPropertyChanged(object sender,
            System.ComponentModel.PropertyChangedEventArgs eventArgs)
        {
            switch (eventArgs.PropertyName)
            {
                case nameof(SettingsViewModel.CalorieDayGoal):
                    UpdateCalorieStats();
                    break;
            }
        }

        private void SessionModelOnPropertyChanged(object sender,
            System.ComponentModel.PropertyChangedEventArgs eventArgs)
        {
            switch (eventArgs.PropertyName)
            {
                case nameof(SessionModel.BurnedCalories):
                    UpdateCalorieStats();
                    break;
                // Forwards other session properties by name, so bindings to identically named
                // properties here refresh. BurnedCalories is handled apart because it needs a
                // database reload.
                default:
                    RaisePropertyChanged(eventArgs.PropertyName);
                    break;
            }
        }

        private void UpdateCalorieStats()
        {
            // Replacing the arrays before CalculateMaxProgressBarValue ensures the maximum uses
            // fresh data.
            WeeklyCalories = DatabaseModel.ReadWeeklyCalories();
            MonthlyCalories = DatabaseModel.ReadMonthlyCalories();

            // These are computed passthroughs with no setter, so their change must be raised by
            // hand.
            RaisePropertyChanged(nameof(BurnedCalories));
            RaisePropertyChanged(nameof(CalorieDayGoal));

            CalculateMaxProgressBarValue();
        }

        private void CalculateMaxProgressBarValue()
        {
            var calorieMax = 0;

            // Appending 0 keeps Max from throwing on an empty array and floors the result at 0.
            calorieMax = weekMode ? (WeeklyCalories.Concat(new[] {calorieMax})).Max() : (MonthlyCalories.Concat(new[] {calorieMax})).Max();

            // Rounds up to the next multiple of 10 below 100, otherwise to the next multiple of
            // 100, always strictly above the value. For example, 0 gives 10, 37 gives 40, 40 gives
            // 50, 99 gives 100, 250 gives 300 and 300 gives 400.
            if (calorieMax < 100)
            {
                MaxProgressBarValue = (calorieMax / 10 + 1) * 10;
            }
            else
            {
                MaxProgressBarValue = (calorieMax / 100 + 1) * 100;
            }
        }
    }
}
