// Stand-in for DevExpress WPF Map, a map renderer that is not served here: a plain control that
// holds its layers, data providers and pushpins as it is given them, and draws no map.
using System;
using System.Collections.ObjectModel;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/map", "DevExpress.Xpf.Map")]

namespace DevExpress.Xpf.Map
{
    public class GeoPoint
    {
        public GeoPoint()
        {
        }

        public GeoPoint(double latitude, double longitude)
        {
            Latitude = latitude;
            Longitude = longitude;
        }

        public double Latitude { get; set; }
        public double Longitude { get; set; }
    }

    [ContentProperty(nameof(Layers))]
    public class MapControl : Control
    {
        public Collection<LayerBase> Layers { get; } = new Collection<LayerBase>();
    }

    public abstract class LayerBase
    {
    }

    public class ImageLayer : LayerBase
    {
        public OpenStreetMapDataProvider DataProvider { get; set; }
    }

    public class VectorLayer : LayerBase
    {
        public MapItemStorage Data { get; set; }
    }

    public class MapItemStorage
    {
        public Collection<MapPushpin> Items { get; } = new Collection<MapPushpin>();
    }

    public class MapPushpin
    {
        public GeoPoint Location { get; set; }
    }

    public class MapWebRequestEventArgs : EventArgs
    {
        public string UserAgent { get; set; }
    }

    public delegate void MapWebRequestEventHandler(object sender, MapWebRequestEventArgs e);

    /// <summary>Names the tile source; no tile is fetched.</summary>
    public class OpenStreetMapDataProvider
    {
        public event MapWebRequestEventHandler WebRequest;
    }
}
