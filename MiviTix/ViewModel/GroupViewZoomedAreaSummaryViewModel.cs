/*
 * Computes summary figures for the labels currently selected: the share of time within range,
 * above the top limit and below the bottom limit, plus the highest and lowest temperature. It
 * keeps the caller's label collection itself, not a copy, and listens to each label's
 * PropertyChanged. When a label's IsSelected changes, or when ZoomSize is set,
 * CalculateLabelStatistics rebuilds the totals from a Statistics result for each selected label.
 * The five read-only properties are then announced as changed so that bindings read them again.
 * Visibility is a separate notifying property that starts Hidden.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;

namespace MiviTix.ViewModel
{
    public class GroupViewZoomedAreaSummaryViewModel: ViewModelBase
    {

        /// <summary>
        /// This view model keeps its own copy so that the label stats
        /// can be recalculated at its leisure.
        /// </summary>
        ObservableCollection<LabelViewModel> AllLabels;
        int zoomStart;
        int zoomSize;
        decimal timeWithinRangePercentage;
        decimal timeOutsideTopLimitPercentage;
        decimal timeOutsideBottomLimitPercentage;
        decimal? maximumTemperature;
        decimal? minimumTemperature;

        /// <summary>
        /// Loop through all labels within the label collection and perform the
        /// necessary calculations.
        /// </summary>
        void CalculateLabelStatistics()
        {
            // These seeds lie outside any expected reading, so the first selected label's maximum
            // and minimum replace them; they are only published when totalTime is positive.
            decimal maxTempTemp = new decimal(-999.99);
            decimal minTempTemp = new decimal(999.99);

            int totalTimeWithinRange = 0;
            int totalTimeOutsideTopLimit = 0;
            int totalTimeOutsideBottomLimit = 0;
            int totalTime = 0;

            // With an empty collection the body never runs, so the percentage and temperature
            // fields keep whatever they held before (0 and null on a new instance).
            foreach(LabelViewModel labelViewModel in AllLabels)
            {
                //Get statistics (percentage).
                if(labelViewModel.IsSelected)
                {
                    // Each selected label gets its own Statistics result; its time counts are
                    // added to the running totals, and its extremes widen the running maximum and
                    // minimum.
                    Statistics labelStatistics = new Statistics();
                    labelStatistics.Calc(labelViewModel.Label);

                    totalTimeWithinRange += labelStatistics.totalTimeWithinRange;
                    totalTimeOutsideTopLimit += labelStatistics.totalTimeOutsideTopLimit;
                    totalTimeOutsideBottomLimit += labelStatistics.totalTimeOutsideBottomLimit;
                    totalTime += labelStatistics.totalTime;

                    maxTempTemp = Math.Max(maxTempTemp, labelStatistics.maxTemperature);
                    minTempTemp = Math.Min(minTempTemp, labelStatistics.minTemperature);
                }

                //Calculate and store the percentages.
                if (totalTime > 0)
                {
                    // The percentages are computed inside the loop, so the values kept are those
                    // left after the last label, which cover all selected labels. Example: 2
                    // within, 1 over and 0 under, with a total of 3, gives 100*2/3 = 66.666…,
                    // rounded to 66.7, then 33.3 and 0.0. Three equal thirds would each round to
                    // 33.3, so the three figures need not add up to 100.
                    timeWithinRangePercentage = Decimal.Round(100M * totalTimeWithinRange / totalTime, 1);
                    timeOutsideTopLimitPercentage = Decimal.Round(100M * totalTimeOutsideTopLimit / totalTime, 1);
                    timeOutsideBottomLimitPercentage = Decimal.Round(100M * totalTimeOutsideBottomLimit / totalTime, 1);
                }
                else
                {
                    // No counted time, for example when no label is selected, reports every
                    // percentage as 0 instead of dividing by zero.
                    timeWithinRangePercentage = timeOutsideTopLimitPercentage = timeOutsideBottomLimitPercentage = 0;
                }

                //Calculate min/max temperature of the selected sensors; none without a counted reading.
                maximumTemperature = totalTime > 0 ? maxTempTemp : (decimal?)null;
                minimumTemperature = totalTime > 0 ? minTempTemp : (decimal?)null;
            }
            
        }

        /// <summary>
        /// The model needs a copy of the ALL labels array.  Setup a few extra
        /// things like data bindings forward.
        /// </summary>
        public GroupViewZoomedAreaSummaryViewModel(ObservableCollection<LabelViewModel> AllLabels)
        {
            //Setup a couple of the sub-models (children).
            foreach (LabelViewModel labelViewModel in AllLabels)
            {
                // Each label present at construction is subscribed, so its later IsSelected
                // changes reach OnLabelViewModelPropertyChanged.
                labelViewModel.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(OnLabelViewModelPropertyChanged);
            }

            //Keep a copy.  Calc later.
            this.AllLabels = AllLabels;
        }

        Visibility visibility = Visibility.Hidden;

        /// <summary>
        /// Set by sub controls to hide the window.
        /// </summary>
        public Visibility Visibility
        {
            set
            {
                // Setting the same value again raises no notification.
                if (value == visibility)
                    return;

                visibility = value;
                OnPropertyChanged("Visibility");
            }
            get
            {
                return visibility;
            }
        }

        public decimal PercentageOfTimeWithinRange
        {
            get
            {
                return timeWithinRangePercentage;
            }
        }


        public decimal PercentageOfTimeOverTopLimit
        {
            get
            {
                return timeOutsideTopLimitPercentage;
            }
        }

        public decimal PercentageOfTimeUnderBottomLimit
        {
            get
            {
                return timeOutsideBottomLimitPercentage;
            }
        }

        public decimal? MaximumTemperature
        {
            get
            {
                return (maximumTemperature);
            }
        }

        public decimal? MinimumTemperature
        {
            get
            {
                return (minimumTemperature);
            }
        }

        public int ZoomStart
        {
            set
            {
                // Only stores the value; unlike ZoomSize, it triggers no recalculation or
                // notification.
                zoomStart = value;
            }
        }

        public int ZoomSize
        {
            set
            {
                zoomSize = value;

                // Setting ZoomSize is what refreshes the figures: the totals are rebuilt from
                // every selected label, and then each dependent property is announced.
                CalculateLabelStatistics();

                OnPropertyChanged("PercentageOfTimeWithinRange");
                OnPropertyChanged("PercentageOfTimeOverTopLimit");
                OnPropertyChanged("PercentageOfTimeUnderBottomLimit");
                OnPropertyChanged("MaximumTemperature");
                OnPropertyChanged("MinimumTemperature");
            }
        }


        /// <summary>
        /// Monitor this event so that the selected LABELS can be re-calculated.
        /// </summary>
        private void OnLabelViewModelPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Other property changes on a label are ignored, since only selection changes which
            // labels are summed.
            if(e.PropertyName == "IsSelected")
            {
                CalculateLabelStatistics();

                OnPropertyChanged("PercentageOfTimeWithinRange");
                OnPropertyChanged("PercentageOfTimeOverTopLimit");
                OnPropertyChanged("PercentageOfTimeUnderBottomLimit");
                OnPropertyChanged("MaximumTemperature");
                OnPropertyChanged("MinimumTemperature");
            }
        }
    }
}
