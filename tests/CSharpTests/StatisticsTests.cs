using System.Linq;
using VBTests;
using Xunit;
using ZenleZa;

namespace CSharpTests {
    /// <summary>
    /// The program's own statistics of a label, as its group view reckons them.
    /// </summary>
    public class StatisticsTests {
        [Fact]
        public void AlertsFollowTheirModeAndDelay() {
            // Over 8 consecutive and under 2 cumulative, each after 10 minutes; reading 0 is not counted.
            LabelImage image = new LabelImage();
            image.SetAlert(true, 8m, true, true, 10);
            image.SetAlert(false, 2m, false, false, 10);
            foreach (decimal t in new[] { 5m, 9m, 5m, 1m, 5m, 9m, 9m, 1m, 5m, 1m }) {
                image.AddPoint(t, 1);
            }
            Label label = null;
            image.Parse(ref label);
            MiviTix.Statistics statistics = new MiviTix.Statistics();

            statistics.Calc(label);

            Assert.Equal(new[] { 1, 3, 5, 7, 9 }, statistics.excursions.Select(e => e.iSoftStart));
            // The consecutive alert fires on the run that lasts 10 minutes, the cumulative one once
            // 10 minutes add up, and only then.
            Assert.Equal(new[] { false, false, true, true, false }, statistics.excursions.Select(e => e.isAlert));
            Assert.Equal(new[] { 6, 7 }, statistics.excursions.Where(e => e.isAlert).Select(e => e.iSoftAlert));
            Assert.Equal(new[] { 15m, 15m }, new[] { statistics.topDegreeMinutes, statistics.bottomDegreeMinutes });
            Assert.Equal(new[] { 15, 15, 45 }, new[] { statistics.totalTimeOutsideTopLimit, statistics.totalTimeOutsideBottomLimit, statistics.totalTime });
        }
    }
}
