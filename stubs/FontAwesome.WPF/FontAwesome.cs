// Stand-in for the FontAwesome.WPF icon library, which is not served here: the two icon
// elements the Sensor Configuration Tool places, drawn as a plain Unicode glyph.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.fontawesome.io/icons/", "FontAwesome.WPF")]

namespace FontAwesome.WPF
{
    public enum FontAwesomeIcon
    {
        None,
        Spinner,
        Refresh
    }

    /// <summary>An icon shown as text.</summary>
    public class FontAwesome : TextBlock
    {
        public static readonly DependencyProperty IconProperty = DependencyProperty.Register(nameof(Icon), typeof(FontAwesomeIcon), typeof(FontAwesome),
            new PropertyMetadata(FontAwesomeIcon.None, (d, e) => ((TextBlock)d).Text = e.NewValue.Equals(FontAwesomeIcon.None) ? "" : "\u21BB"));
        public static readonly DependencyProperty SpinProperty = DependencyProperty.Register(nameof(Spin), typeof(bool), typeof(FontAwesome));

        public FontAwesomeIcon Icon
        {
            get { return (FontAwesomeIcon)GetValue(IconProperty); }
            set { SetValue(IconProperty, value); }
        }

        public bool Spin
        {
            get { return (bool)GetValue(SpinProperty); }
            set { SetValue(SpinProperty, value); }
        }
    }

    /// <summary>An icon shown as an image.</summary>
    public class ImageAwesome : FontAwesome
    {
    }
}
