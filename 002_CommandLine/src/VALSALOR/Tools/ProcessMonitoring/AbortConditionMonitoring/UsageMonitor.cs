using System;
using System.Diagnostics;
using VALSALOR.Tools.ProcessMonitoring.Configuration;

namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
{
    public enum UsageLimitKind
    {
        /// <summary>
        /// Met while the measure is above the units.
        /// </summary>
        High,
        /// <summary>
        /// Met while the measure is below the units.
        /// </summary>
        Low,
        /// <summary>
        /// Met while the measure stays within +/- the units of the value where that stretch began.
        /// </summary>
        Static
    }

    /// <summary>
    /// A usage condition: each measure is taken over the averaging timespan and compared with the
    /// trigger's units; between two measures the last result stands.
    /// </summary>
    public abstract class UsageMonitor : AbortConditionMonitor
    {
        private readonly UsageLimitKind kind;
        private readonly double units;
        private readonly TimeSpan averagingTimespan;
        private DateTime measureStart = DateTime.MinValue;
        private double stretchStart = double.NaN;
        private bool breaksLimit;

        protected UsageMonitor(string name, string measureName, string unit, UsageLimitKind kind, UsageTrigger trigger)
            : base(name + " " + kind.ToString().ToLowerInvariant(),
                string.Format("{0} {1} {2} {3} for {4} s, averaging {5} s", measureName,
                    kind == UsageLimitKind.High ? ">" : kind == UsageLimitKind.Low ? "<" : "within +/-",
                    trigger.units, unit, trigger.timespan.TotalSeconds, trigger.averagingTimespan.TotalSeconds),
                trigger.timespan)
        {
            this.kind = kind;
            units = trigger.units;
            averagingTimespan = trigger.averagingTimespan;
        }

        /// <summary>
        /// Begins a new measure with the process's values now.
        /// </summary>
        protected abstract void BeginMeasure(Process process);

        /// <summary>
        /// Takes the values of each later pass of the measure.
        /// </summary>
        protected virtual void Sample(Process process)
        {
        }

        /// <summary>
        /// The measure over the time elapsed since it began.
        /// </summary>
        protected abstract double EndMeasure(Process process, TimeSpan elapsed);

        protected override bool BreaksLimit(Process process)
        {
            DateTime now = DateTime.Now;
            if (measureStart != DateTime.MinValue)
            {
                Sample(process);
                if (now - measureStart < averagingTimespan)
                {
                    return breaksLimit;
                }
                breaksLimit = Compare(EndMeasure(process, now - measureStart));
            }
            measureStart = now;
            BeginMeasure(process);
            return breaksLimit;
        }

        /// <summary>
        /// Static: a measure outside the band (and the first one) begins a new stretch at its value.
        /// </summary>
        private bool Compare(double measure)
        {
            switch (kind)
            {
                case UsageLimitKind.High:
                    return measure > units;
                case UsageLimitKind.Low:
                    return measure < units;
            }
            if (Math.Abs(measure - stretchStart) <= units)
            {
                return true;
            }
            stretchStart = measure;
            return false;
        }
    }
}
