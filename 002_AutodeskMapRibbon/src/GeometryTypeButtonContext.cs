/*
 * Holds the bindable state of one geometry-type toggle button, point, line or polygon. Setting
 * Type picks the button text from resources. IsChecked is a dependency property whose change
 * callback stores the checked type in the static CurrentGeomType and passes it to
 * StyleRibbonInfoAccessor when the stored selection is unset or different. Each property change
 * raises PropertyChanged, which StyleTabGeometryPanelContext listens to in order to announce the
 * newly selected geometry type.
 */
using System;
using System.Windows;

using Autodesk.Gis.ObjectModels.LayerDefinition;
using System.ComponentModel;
using Autodesk.Spatial.Studio.UI;


namespace Autodesk.Map.Ribbon
{
    public class GeometryTypeButtonContext : DependencyObject, INotifyPropertyChanged
    {
        /// <summary>
        /// Shared by all instances and written only when some button becomes checked, so unchecking
        /// a button leaves the last checked type in place.
        /// </summary>
        public static Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType CurrentGeomType = Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType.kGeomInvalidContext;

        /// <summary>
        /// Defaults to false, and WPF runs OnIsCheckedChanged only when the value actually changes,
        /// so setting false on an unchecked button raises nothing.
        /// </summary>
        public static readonly DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked",
                typeof(Boolean), typeof(GeometryTypeButtonContext),
                new FrameworkPropertyMetadata(false, OnIsCheckedChanged));

        Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType type = Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType.kGeomInvalidContext;
        bool isEnabled = false;
        String text = String.Empty;
        /// <summary>
        /// Type is assigned first so Text is filled in, then Reset leaves the new button unchecked
        /// and disabled.
        /// </summary>
        public GeometryTypeButtonContext(Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType type)
        {
            this.Type = type;
        
            Reset();
        }

        public Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType Type
        {
            set
            {
                type = value;
                // Any value other than line, point or polygon, including kGeomInvalidContext,
                // gives empty text; every branch goes through the Text setter and raises a "Text"
                // notification.
                switch (value)
                {
                    case Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType.kGeomLineContext:
                        Text = Properties.Resources.StyleTab_LineString;
                        break;
                    case Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType.kGeomPointContext:
                        Text = Properties.Resources.StyleTab_Point;
                        break;
                    case Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType.kGeomPolygonContext:
                        Text = Properties.Resources.StyleTab_Polygon;
                        break;
                    default:
                        Text = String.Empty;
                        break;        
                }
            }
            get
            {
                return type;
            }
        }

        /// <summary>
        /// The DependencyProperty backing the IsChecked property
        /// </summary>
        public bool IsChecked
        {
            get
            {
                return (bool)GetValue(IsCheckedProperty);
            }
            set
            {
                SetValue(IsCheckedProperty, value);
            }
        }

        private static void OnIsCheckedChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            GeometryTypeButtonContext obj = d as GeometryTypeButtonContext;
            if (obj == null)
                return;
            // Only the change to true updates the shared selection; a change to false still
            // reaches the notification below.
            if ((bool)e.NewValue)
            {
                // Set current geom type selection to this type	
                CurrentGeomType = obj.Type;

                // Calls the setter when no selection is stored yet or it holds another type, so
                // checking the already selected type does not set it again.
                if (StyleRibbonInfoAccessor.CurrentGeomTypeSelection != obj.Type || 
                    StyleRibbonInfoAccessor.CurrentGeomTypeSelection == null)
                {
                    StyleRibbonInfoAccessor.SetCurrentGeomTypeSelection(obj.Type);
                }
            }
            // Notify any listener
            obj.NotifyChange("IsChecked");
        }

        /// <summary>
        /// The setter notifies on every assignment, including one that repeats the current value.
        /// </summary>
        public bool IsEnabled
        {
            set
            { 
                isEnabled = value;
                NotifyChange("IsEnabled");
            }
            get
            {
                return isEnabled;
            }
        }

        /// <summary>
        /// The setter is private, so the text changes only through the Type setter.
        /// </summary>
        public String Text
        {
            private set
            { 
                text = value;
                NotifyChange("Text");
            }
            get
            {
                return text;
            }
        }

        /// <summary>
        /// StyleTabGeometryPanelContext calls this on each layer change, before deciding which
        /// buttons to enable and check again.
        /// </summary>
        public void Reset()
        {
            IsChecked = false;
            IsEnabled = false;
        }
    

        /// <summary>
        /// Does nothing while no handler is subscribed.
        /// </summary>
        void NotifyChange(string propName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propName));
        }

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion
    }
}
