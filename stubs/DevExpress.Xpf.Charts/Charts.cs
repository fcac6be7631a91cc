// Stand-in for DevExpress WPF Charts, a chart renderer that is not served here: a plain control
// that holds the legend it is given, and the chart points the view models keep.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/charts", "DevExpress.Xpf.Charts")]

namespace DevExpress.Xpf.Charts
{
    public class ChartControl : ContentControl
    {
        public Legend Legend { get; set; }
    }

    public class Legend : Control
    {
    }

    /// <summary>One point of a series: a time argument and its value.</summary>
    public class SeriesPoint
    {
        public SeriesPoint(DateTime argument, double value)
        {
            DateTimeArgument = argument;
            Value = value;
        }

        public DateTime DateTimeArgument { get; set; }
        public double Value { get; set; }
    }
}
