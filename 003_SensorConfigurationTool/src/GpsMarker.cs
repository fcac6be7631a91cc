/*
 * Holds a map marker's display name and DevExpress GeoPoint, raising PropertyChanged on each
 * property assignment so bound views refresh.
 */
using DevExpress.Xpf.Map;
using System;
using System.ComponentModel;

namespace SensorConfigurationTool
{
    public class GpsMarker : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler   PropertyChanged;

        private string      name;
        private GeoPoint    location;

        public string Name
        {
            get
            {
               return name; 
            }
            set
            {
                name = value;

                OnPropertyChanged("Name");
            }
        }
        public GeoPoint Location
        {
            get
            {
                return location;
            }
            set
            {
                location = value;

                OnPropertyChanged("Location");
            }
        }

        public GpsMarker(string title = "", string lat = "0.0", string lon = "0.0")
        {
            location = new GeoPoint();

            location.Latitude   = Convert.ToDouble(lat);
            location.Longitude  = Convert.ToDouble(lon);

            // For title "A", lat "1.5" and lon "2", the name is "A1.5, 2".
            name = title + lat + ", " + lon;
        }

        protected void OnPropertyChanged(string name)
        {
            // The local copy stops a handler removed after the null check from causing a null
            // call.
            PropertyChangedEventHandler handler = PropertyChanged;

            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(name));
            }
        }
    }
}
