// Stand-in for Infragistics (Infragistics.Win.UltraWinGrid): column summaries (sum, average,
// minimum, maximum, count or a formula over the rows) and their computed values. Written for the
// program's callers; not the vendor's code.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using Infragistics.Shared;
using Infragistics.Win.UltraWinCalcManager;

namespace Infragistics.Win.UltraWinGrid
{
    public class SummarySettings : KeyedSubObjectBase
    {
        private readonly UltraGridBand _band;

        internal SummarySettings(UltraGridBand band, string key, SummaryType type, string formula, UltraGridColumn sourceColumn)
            : base(key)
        {
            _band = band;
            SummaryType = type;
            Formula = formula ?? string.Empty;
            SourceColumn = sourceColumn;
            DisplayFormat = "{0}";
        }

        public UltraGridBand Band { get { return _band; } }
        public SummaryType SummaryType { get; set; }
        public UltraGridColumn SourceColumn { get; set; }

        /// <summary>Formula of a SummaryType.Formula summary, e.g. "sum([a])/sum([b])".</summary>
        public string Formula { get; set; }

        /// <summary>Composite format for the text, with {0} the value; the column's Format is used when it has no own format.</summary>
        public string DisplayFormat { get; set; }

        internal object Compute(UltraGridBase grid)
        {
            if (SummaryType == SummaryType.Formula)
            {
                return FormulaEvaluator.Evaluate(Formula, null, grid.ColumnValues);
            }
            if (SourceColumn == null)
            {
                return null;
            }
            string aggregate;
            switch (SummaryType)
            {
                case SummaryType.Average: aggregate = "avg"; break;
                case SummaryType.Minimum: aggregate = "min"; break;
                case SummaryType.Maximum: aggregate = "max"; break;
                case SummaryType.Count: aggregate = "count"; break;
                default: aggregate = "sum"; break;
            }
            return FormulaEvaluator.Aggregate(aggregate, grid.ColumnValues(SourceColumn.Key));
        }

        internal string Format(object value)
        {
            string format = DisplayFormat ?? "{0}";
            if (format == "{0}" && SourceColumn != null && !string.IsNullOrEmpty(SourceColumn.Format) && SummaryType != SummaryType.Count)
            {
                format = "{0:" + SourceColumn.Format + "}";
            }
            return string.Format(CultureInfo.CurrentCulture, format, value);
        }
    }

    public class SummarySettingsCollection : IEnumerable
    {
        private readonly List<SummarySettings> _list = new List<SummarySettings>();
        private readonly UltraGridBand _band;

        internal SummarySettingsCollection(UltraGridBand band)
        {
            _band = band;
        }

        public int Count { get { return _list.Count; } }

        public SummarySettings this[int index] { get { return _list[index]; } }

        public SummarySettings this[string key]
        {
            get { return _list.Find(s => string.Equals(s.Key, key, StringComparison.OrdinalIgnoreCase)); }
        }

        public SummarySettings Add(SummaryType type, UltraGridColumn sourceColumn)
        {
            return Add(sourceColumn == null ? type.ToString() : sourceColumn.Key, type, sourceColumn);
        }

        public SummarySettings Add(string key, SummaryType type, UltraGridColumn sourceColumn)
        {
            return Add(new SummarySettings(_band, key, type, null, sourceColumn));
        }

        /// <summary>A formula summary, shown under sourceColumn.</summary>
        public SummarySettings Add(string key, string formula, UltraGridColumn sourceColumn)
        {
            return Add(new SummarySettings(_band, key, SummaryType.Formula, formula, sourceColumn));
        }

        private SummarySettings Add(SummarySettings settings)
        {
            _list.Add(settings);
            _band.Invalidate();
            return settings;
        }

        public void Remove(SummarySettings settings)
        {
            _list.Remove(settings);
            _band.Invalidate();
        }

        public void Clear()
        {
            _list.Clear();
            _band.Invalidate();
        }

        public bool Exists(string key)
        {
            return this[key] != null;
        }

        public IEnumerator GetEnumerator()
        {
            return _list.ToArray().GetEnumerator();
        }

        internal void RemoveFor(UltraGridColumn column)
        {
            _list.RemoveAll(s => s.SourceColumn == column);
        }
    }

    /// <summary>The value of one summary over the grid's rows.</summary>
    public class SummaryValue
    {
        private readonly SummarySettings _settings;
        private readonly object _value;
        private readonly string _text;

        internal SummaryValue(SummarySettings settings, object value, string text)
        {
            _settings = settings;
            _value = value;
            _text = text;
        }

        public SummarySettings SummarySettings { get { return _settings; } }
        public object Value { get { return _value; } }
        public string SummaryText { get { return _text; } }
    }

    public class SummaryValuesCollection : IEnumerable
    {
        private readonly List<SummaryValue> _list = new List<SummaryValue>();

        internal SummaryValuesCollection(UltraGridBase grid)
        {
            // Only band 0's summaries are worked out here, whatever rows this collection came
            // from, and a summary that throws gets the text #ERR. In the library, each rows
            // collection, child rows included, carries the summaries of its own band.
            foreach (SummarySettings settings in grid.DisplayLayout.Bands[0].Summaries)
            {
                object value;
                string text;
                try
                {
                    value = settings.Compute(grid);
                    text = settings.Format(value);
                }
                catch (Exception)
                {
                    value = null;
                    text = "#ERR";
                }
                _list.Add(new SummaryValue(settings, value, text));
            }
        }

        public int Count { get { return _list.Count; } }

        public SummaryValue this[int index] { get { return _list[index]; } }

        public SummaryValue this[string key]
        {
            get { return _list.Find(v => string.Equals(v.SummarySettings.Key, key, StringComparison.OrdinalIgnoreCase)); }
        }

        public IEnumerator GetEnumerator()
        {
            return _list.GetEnumerator();
        }
    }
}
