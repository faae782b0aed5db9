/*
 * Derives summary statistics from a label's logged temperature samples. Calc walks
 * label.SoftDataPoints once and skips index 0 and every sample inside the start-up wait. It
 * accumulates totals, extremes, degree-minutes and time outside the top and bottom alert limits.
 * Each limit keeps its own open-excursion state, and CheckEndOfExcursion moves a finished
 * excursion into the shared excursions list. Calc leaves its results in public fields. It does not
 * reset the sums or the excursion list, so a second call adds onto the first.
 */
using ZenleZa;
using System;
using System.Collections.Generic;

namespace MiviTix
{
    class Statistics
    {
        const int minutesBetweenReads = 5;

        public decimal mktValue = 0;
        public decimal minTemperature, maxTemperature, avgTemperature = 0, stdDeviation = 0;
        public int totalTimeWithinRange = 0, totalTime = 0;
        public decimal topDegreeMinutes = 0, bottomDegreeMinutes = 0;

        public int totalTimeOutsideTopLimit = 0, totalTimeOutsideBottomLimit = 0;

        public List<Excursion> excursions = new List<Excursion>();
        /// <summary>
        /// One out-of-range run for one limit. iSoftStart and iSoftEnd are its first and last
        /// SoftDataPoints indexes, iSoftAlert is where the alert condition was met, duration is its
        /// minutes out, and isAlert records whether the alert fired.
        /// </summary>
        public class Excursion
        {
            public int iSoftStart;
            public int iSoftAlert;
            public int iSoftEnd;
            public long duration;
            public bool isAlert;
        }

        /// <summary>
        /// Per-limit tracking during Calc; a minutesOut of 0 means no excursion is open.
        /// </summary>
        public class ExcursionStatusClass
        {
            public long minutesOut;
            public Excursion CurrentExcursion;
        }

        public void Calc(Label label)
        {
            decimal totalTemperature = 0;
            decimal sumTempSquared = 0;
            long validSamples = 0;
            long minutesSinceLastSample = 0;

            // Slot 0 tracks the top alert and slot 1 the bottom alert; CheckEndOfExcursion takes
            // the same index.
            var excursionStatus = new ExcursionStatusClass[]
                {
                    new ExcursionStatusClass(),new ExcursionStatusClass() 
                };

            //each cumulative alert (0 top, 1 bottom) is logged once, on the excursion that reaches its delay
            bool[] hasExcursionBeenLoggedOnce = new bool[2];

            // Sentinels so the first counted sample replaces both; with no counted samples they
            // keep these values.
            minTemperature = 999.99M;
            maxTemperature = -999.99M;

            List<Label.SoftDataPoint> listOfSoftDataPoints = label.SoftDataPoints;


            // Starting at 1 means the first point is never counted; the clock then advances
            // HistorySampleRate minutes per point.
            for (int i = 1; i < listOfSoftDataPoints.Count; i++)
            {
                minutesSinceLastSample += Label.HistorySampleRate;

                // Samples up to WaitBeforeAlert minutes are skipped entirely. With a rate of 10
                // and a wait of 30, points 1 to 3 are skipped and point 4, at 40 minutes, is the
                // first counted.
                if (minutesSinceLastSample <= label.Header.WaitBeforeAlert)
                {
                    continue;
                }

                validSamples++;
                totalTime += Label.HistorySampleRate;
                totalTemperature += listOfSoftDataPoints[i].Temp;
                sumTempSquared += (listOfSoftDataPoints[i].Temp) * (listOfSoftDataPoints[i].Temp);

                // Adds one exponential term per counted sample, using the temperature shifted from
                // Celsius to Kelvin; Calc leaves mktValue as this raw sum.
                mktValue += (decimal)Math.Exp(-9982.68 / ((double)listOfSoftDataPoints[i].Temp + 273.15));

                if (minTemperature > listOfSoftDataPoints[i].Temp)
                    minTemperature = listOfSoftDataPoints[i].Temp;
                if (maxTemperature < listOfSoftDataPoints[i].Temp)
                    maxTemperature = listOfSoftDataPoints[i].Temp;

                // IsOverAlertType true tests above the limit, false tests below it, and null never
                // matches, so an unset alert records no time out.
                if ((label.Header.TopAlert.IsOverAlertType == true && listOfSoftDataPoints[i].Temp > label.Header.TopAlert.TemperatureLimit) ||
                        (label.Header.TopAlert.IsOverAlertType != null && label.Header.TopAlert.IsOverAlertType == false && listOfSoftDataPoints[i].Temp < label.Header.TopAlert.TemperatureLimit))
                {
                    // Weights each out-of-range sample by its distance from the limit: rate 10,
                    // temperature 9.5 and limit 8 add 15.
                    topDegreeMinutes += Label.HistorySampleRate * Math.Abs(listOfSoftDataPoints[i].Temp - label.Header.TopAlert.TemperatureLimit);
                    if (excursionStatus[0].minutesOut == 0)
                    {
                        excursionStatus[0].CurrentExcursion = new Excursion() { iSoftStart = i };
                    }
                    excursionStatus[0].minutesOut += Label.HistorySampleRate;
                    totalTimeOutsideTopLimit += Label.HistorySampleRate;
                    // Consecutive mode compares the current run with the delay. Otherwise the
                    // total time out across all runs is compared, so the alert can fire during a
                    // later short run.
                    if ((label.Header.TopAlert.IsConsecutive && excursionStatus[0].minutesOut >= label.Header.TopAlert.DelayBeforeAlert) ||
                            (!label.Header.TopAlert.IsConsecutive && totalTimeOutsideTopLimit >= label.Header.TopAlert.DelayBeforeAlert))
                    {
                        // In consecutive mode every run that reaches the delay is marked, at the
                        // first index where it did.
                        if (label.Header.TopAlert.IsConsecutive)
                        {
                            if (!excursionStatus[0].CurrentExcursion.isAlert)
                            {
                                excursionStatus[0].CurrentExcursion.isAlert = true;
                                excursionStatus[0].CurrentExcursion.iSoftAlert = i;
                            }
                        }
                        else if (!hasExcursionBeenLoggedOnce[0])
                        {
                            // In cumulative mode only the run in which the total first reaches the
                            // delay is marked; the flag keeps later runs unmarked.
                            hasExcursionBeenLoggedOnce[0] = true;
                            excursionStatus[0].CurrentExcursion.isAlert = true;
                            excursionStatus[0].CurrentExcursion.iSoftAlert = i;
                        }
                    }
                }
                else
                {
                    // Back in range: closes any open top excursion at the previous index.
                    CheckEndOfExcursion(i,0,excursionStatus,label);
                }

                if ((label.Header.BottomAlert.IsOverAlertType == true && listOfSoftDataPoints[i].Temp > label.Header.BottomAlert.TemperatureLimit) ||
                   (label.Header.BottomAlert.IsOverAlertType != null && label.Header.BottomAlert.IsOverAlertType == false && listOfSoftDataPoints[i].Temp < label.Header.BottomAlert.TemperatureLimit))
                {
                    bottomDegreeMinutes += Label.HistorySampleRate * Math.Abs(listOfSoftDataPoints[i].Temp - label.Header.BottomAlert.TemperatureLimit);
                    if (excursionStatus[1].minutesOut == 0)
                    {
                        excursionStatus[1].CurrentExcursion = new Excursion() { iSoftStart = i };
                    }
                    excursionStatus[1].minutesOut += Label.HistorySampleRate;
                    totalTimeOutsideBottomLimit += Label.HistorySampleRate;
                    if ((label.Header.BottomAlert.IsConsecutive && excursionStatus[1].minutesOut >= label.Header.BottomAlert.DelayBeforeAlert) ||
                       (!label.Header.BottomAlert.IsConsecutive && totalTimeOutsideBottomLimit >= label.Header.BottomAlert.DelayBeforeAlert))
                    {
                        if (label.Header.BottomAlert.IsConsecutive)
                        {
                            if (!excursionStatus[1].CurrentExcursion.isAlert)
                            {
                                excursionStatus[1].CurrentExcursion.isAlert = true;
                                excursionStatus[1].CurrentExcursion.iSoftAlert = i;
                            }
                        }
                        else if (!hasExcursionBeenLoggedOnce[1])
                        {
                            hasExcursionBeenLoggedOnce[1] = true;
                            excursionStatus[1].CurrentExcursion.isAlert = true;
                            excursionStatus[1].CurrentExcursion.iSoftAlert = i;
                        }
                    }
                }
                else
                {
                    CheckEndOfExcursion(i, 1, excursionStatus, label);
                    continue;
                }

            } // End loop

            // Closes excursions still open after the last sample; passing Count makes iSoftEnd the
            // last index.
            CheckEndOfExcursion(listOfSoftDataPoints.Count, 0, excursionStatus, label);
            CheckEndOfExcursion(listOfSoftDataPoints.Count, 1, excursionStatus, label);

            if (validSamples > 0)
            {
                avgTemperature = decimal.Round(totalTemperature / validSamples, 2);

                // Sample standard deviation from the running sums: temperatures 2 and 4 give a
                // total of 6 and squares of 20, so (20 - 36/2) / 1 = 2, which rounds to 1.41.
                if (validSamples > 1)
                    stdDeviation = decimal.Round(Convert.ToDecimal(Math.Sqrt((double)(sumTempSquared - (totalTemperature * totalTemperature / validSamples)) / (validSamples - 1))), 2);
            }

            // When both alerts test the same direction, their out-of-range sets nest, so the
            // overlap is removed by taking the larger total; otherwise the two are treated as
            // disjoint. Total 100, top 20 and bottom 30 give 70 or 50.
            if (label.Header.TopAlert.IsOverAlertType != null && label.Header.BottomAlert.IsOverAlertType != null && label.Header.TopAlert.IsOverAlertType == label.Header.BottomAlert.IsOverAlertType)
                totalTimeWithinRange = totalTime - Math.Max(this.totalTimeOutsideTopLimit, this.totalTimeOutsideBottomLimit);
            else
                totalTimeWithinRange = totalTime - this.totalTimeOutsideTopLimit - this.totalTimeOutsideBottomLimit;

        }

        /// <summary>
        /// i is the sample that ended the run, hence i - 1. Resetting minutesOut lets the next
        /// out-of-range sample open a new Excursion. Excursions are appended in the order they end,
        /// with top and bottom interleaved.
        /// </summary>
        private void CheckEndOfExcursion(int i, int x,ExcursionStatusClass[] excursionStatus,Label label)
        {
            if (excursionStatus[x].minutesOut > 0)
            {
                excursionStatus[x].CurrentExcursion.duration = excursionStatus[x].minutesOut;
                excursionStatus[x].CurrentExcursion.iSoftEnd = i - 1;
                excursions.Add(excursionStatus[x].CurrentExcursion);
                excursionStatus[x].minutesOut = 0;
            }
        }

    }
}
