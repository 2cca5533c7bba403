/*
 * A ribbon toggle button that previews a color from its text value and draws it in one of three
 * layouts. Setting DemoBrushString runs OnDemoBrushStringChanged, which parses the text with
 * StringToBrush into DemoBrush and recomputes IsShowExpressionRect. On Loaded, the grid matching
 * RenderingMode is shown, and for the icon layouts the bitmap is read from IconSource.
 * ChangeColorMode then sets the enabled or disabled look, and runs again whenever IsEnabled
 * changes. Mouse presses on the popup are marked handled while LayerUtil.IsAcadCommandInProgress
 * reports true.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Autodesk.Gis.Utility;
using Autodesk.Gis.UI.EnhancedStyleEditor.View.Controls;

namespace Autodesk.Map.Ribbon
{
    // Interaction logic for ColorDropDown.xaml
    public partial class ColorDropDown : ToggleButton, System.ComponentModel.INotifyPropertyChanged
    {
        public ColorDropDown()
        {
            // Must run before anything else so the named grids, images and text elements from the
            // XAML exist before any handler touches them.
            InitializeComponent();
            // Description starts as empty rather than null. No listener is attached yet, so this
            // notification reaches no one.
            Description = string.Empty;

            // Enabling or disabling the button re-runs ChangeColorMode, so opacity and icon source
            // follow the new state.
            IsEnabledChanged += new DependencyPropertyChangedEventHandler(ColorDropDown_IsEnabledChanged);

            // Grid choice and icon loading wait for Loaded, when RenderingMode and IconSource from
            // markup have already been applied.
            this.Loaded += ColorDropDown_Loaded;
        }

        /// <summary>
        /// No change callback. The CLR setter is private, and within this class the brush is
        /// written only from OnDemoBrushStringChanged.
        /// </summary>
        public static readonly DependencyProperty DemoBrushProperty =
        DependencyProperty.Register("DemoBrush", typeof(Brush), typeof(ColorDropDown),
        new UIPropertyMetadata((PropertyChangedCallback)null));

        /// <summary>
        /// The brush to use if the DemoBrushString fails parsing
        /// </summary>
        private Brush defaultBrush = new SolidColorBrush(Colors.Transparent);

        /// <summary>
        /// Brush based on the demo brush string
        /// </summary>
        public Brush DemoBrush
        {
            get
            {
                return (Brush)GetValue(DemoBrushProperty);
            }

            private set
            {
                SetValue(DemoBrushProperty, value);
                // Combined with the explicit call in OnDemoBrushStringChanged, each new
                // DemoBrushString raises PropertyChanged for DemoBrush twice.
                NotifyPropertyChanged("DemoBrush");
            }
        }

        /// <summary>
        /// A tooltip supplied by the popup's event replaces this button's tooltip. A null one
        /// restores StaticToolTip, which may itself be null.
        /// </summary>
        public void ColorPopup_ToolTipChanged(object sender, ToolTipChangedEventArgs e)
        {
            //判断用户自定义tooltip事件
            if (e.ToolTip != null)
            {
                this.ToolTip = e.ToolTip;
            }
            else
            {
                this.ToolTip = this.StaticToolTip;
            }
        }

        public string ParameterName
        {
            get
            {
                // Returns null until a name is set, because the property is registered without a
                // default.
                return GetValue(ParameterNameProperty) as string;
            }
            set
            {
                SetValue(ParameterNameProperty, value);
            }
        }

        public static readonly DependencyProperty ParameterNameProperty =
            DependencyProperty.Register("ParameterName", typeof(string), typeof(ColorDropDown));

        public ToolTip StaticToolTip
        {
            get
            {
                return GetValue(StaticToolTipProperty) as ToolTip;
            }
            set
            {
                SetValue(StaticToolTipProperty, value);
            }
        }

        public static readonly DependencyProperty StaticToolTipProperty =
            DependencyProperty.Register("StaticToolTip", typeof(ToolTip), typeof(ColorDropDown),
            new PropertyMetadata(null));


        //IsShowExpressionRect
        // Public property
        public bool IsShowExpressionRect
        {
            get { return (bool)GetValue(IsShowExpressionRectProperty); }
            set { SetValue(IsShowExpressionRectProperty, value); }
        }

        /// <summary>
        /// Defaults to false. It is rewritten by SetIsShowExpressionRect on every DemoBrushString
        /// change, so a value set directly lasts only until the text changes again.
        /// </summary>
        public static readonly DependencyProperty IsShowExpressionRectProperty =
            DependencyProperty.Register("IsShowExpressionRect", typeof(bool), typeof(ColorDropDown), new PropertyMetadata(false));

        /// <summary>
        /// Text counts as an expression when DataConversion.StringToColor cannot turn it into a
        /// color and returns Color.Empty. Null or empty text is never an expression.
        /// </summary>
        private bool IsColorExpression()
        {
            if (string.IsNullOrEmpty(DemoBrushString))
            {
                return false;
            }
            System.Drawing.Color color = DataConversion.StringToColor(DemoBrushString);
            if (color == System.Drawing.Color.Empty) {
                return true;
            }
            return false;
        }
        private void SetIsShowExpressionRect()
        {
            // Only the icon-with-underline layout can show the expression rectangle. For
            // FillWithText and IconOnly it is always cleared.
            if (RenderingMode == ColorRenderingMode.IconWithUnderline)
            {
                IsShowExpressionRect = this.IsColorExpression();
                return;
            }
            IsShowExpressionRect = false;
        }
        /// <summary>
        /// Default null. The callback runs only when the stored string actually changes, and it
        /// keeps DemoBrush and IsShowExpressionRect derived from this text.
        /// </summary>
        public static readonly DependencyProperty DemoBrushStringProperty =
            DependencyProperty.Register("DemoBrushString", typeof(string), typeof(ColorDropDown),
            new FrameworkPropertyMetadata(null, new PropertyChangedCallback(OnDemoBrushStringChanged)));


        /// <summary>
        /// The nicely formated string to display the formatted color to the user
        /// </summary>
        public string DemoBrushString
        {
            get
            {
                return (string)GetValue(DemoBrushStringProperty);
            }
            set
            {
                SetValue(DemoBrushStringProperty, value);
            }
        }

        /// <summary>
        /// converts the incoming DemoBrushString into a displayable demo color brush using the DemoBrush DependencyProperty
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        private static void OnDemoBrushStringChanged(DependencyObject sender, DependencyPropertyChangedEventArgs args)
        {
            // cast the dependency object to this type of control

            ColorDropDown color = sender as ColorDropDown;
            // don't cast if dependency object was null
            if (null == color)
            {
                return;
            }
            // convert the new string value to a brush and store in dependency property DemoBrush
            color.DemoBrush = color.StringToBrush(args.NewValue as string);

            //文本模式下不支持表达式
            color.SetIsShowExpressionRect();

            // notify listeners that the demo brush has changed
            color.NotifyPropertyChanged("DemoBrush");
        }

        /// <summary>
        /// A plain field rather than a dependency property, so Description cannot be a binding
        /// target. Bindings that read it learn of changes only through PropertyChanged.
        /// </summary>
        private string desc;

        /// <summary>
        /// Gets a brief text description about this dropdown, such as "ForecolorDropDown"
        /// </summary>
        public string Description
        {
            get { return this.desc; }
            set
            {
                this.desc = value;
                this.NotifyPropertyChanged("Description");
            }
        }

        public static readonly DependencyProperty StyleContextProperty =
            DependencyProperty.Register("StyleContext", typeof(Autodesk.Gis.UI.StyleEditor.
            IStyleEditorContext), typeof(ColorDropDown),
            new UIPropertyMetadata(null));

        /// <summary>
        /// Gets or sets the style context
        /// </summary>
        public Autodesk.Gis.UI.StyleEditor.IStyleEditorContext StyleContext
        {
            get
            {
                return (Autodesk.Gis.UI.StyleEditor.IStyleEditorContext)GetValue(StyleContextProperty);
            }
            set
            {
                SetValue(StyleContextProperty, value);
            }
        }

        /// <summary>
        /// The default is an absolute pack URI, so LoadIcon has a fallback to build a Uri from when
        /// markup sets no IconSource.
        /// </summary>
        public static readonly DependencyProperty IconSourceProperty =
            DependencyProperty.Register("IconSource", typeof(string), typeof(ColorDropDown),
            new UIPropertyMetadata("pack://application:,,,/AcMapRibbon;component/StyleTab/Icons/Missing.ico"));

        /// <summary>
        /// Gets or sets the Icon Source property
        /// </summary>
        public string IconSource
        {
            get
            {
                return (string)GetValue(IconSourceProperty);
            }
            set
            {
                SetValue(IconSourceProperty, value);
            }
        }

        /// <summary>
        /// Defaults to FillWithText. The grids are chosen from this value once, on Loaded, with no
        /// change callback. Later changes alter what ChangeColorMode and SetIsShowExpressionRect
        /// do, but do not switch the visible grid.
        /// </summary>
        public static readonly DependencyProperty RenderingModeProperty =
            DependencyProperty.Register("RenderingMode", typeof(ColorRenderingMode), typeof(ColorDropDown),
            new UIPropertyMetadata(ColorRenderingMode.FillWithText));

        /// <summary>
        /// Gets or sets the rendering mode
        /// </summary>
        public ColorRenderingMode RenderingMode
        {
            get
            {
                return (ColorRenderingMode)GetValue(RenderingModeProperty);
            }
            set
            {
                SetValue(RenderingModeProperty, value);
            }
        }

        void ColorDropDown_IsEnabledChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            ChangeColorMode();
        }

        /// <summary>
        /// Shows the grid that matches the rendering mode
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ColorDropDown_Loaded(object sender, RoutedEventArgs e)
        {
            // For each named mode, one grid is made visible and the other two collapsed. The icon
            // is loaded only for the two icon layouts, because FillWithText has no image.
            switch (RenderingMode)
            {
                case ColorRenderingMode.FillWithText:
                    this.IconWithUnderlineGrid.Visibility = System.Windows.Visibility.Collapsed;
                    this.IconOnlyGrid.Visibility = System.Windows.Visibility.Collapsed;
                    this.FillWithTextGrid.Visibility = System.Windows.Visibility.Visible;
                    break;
                case ColorRenderingMode.IconWithUnderline:
                    this.IconWithUnderlineGrid.Visibility = System.Windows.Visibility.Visible;
                    this.IconOnlyGrid.Visibility = System.Windows.Visibility.Collapsed;
                    this.FillWithTextGrid.Visibility = System.Windows.Visibility.Collapsed;
                    LoadIcon();
                    break;
                case ColorRenderingMode.IconOnly:
                    this.IconWithUnderlineGrid.Visibility = System.Windows.Visibility.Collapsed;
                    this.IconOnlyGrid.Visibility = System.Windows.Visibility.Visible;
                    this.FillWithTextGrid.Visibility = System.Windows.Visibility.Collapsed;
                    LoadIcon();
                    break;
                default:
                    // Values outside the three named modes leave the XAML visibilities as they
                    // were and load no icon.
                    break;
            }
        }

        private BitmapImage enabledIconSource;
        private BitmapImage disabledIconSource;
        /// <summary>
        /// Opacity used for the swatch, the icon, or both while disabled. The enabled state always
        /// uses 1.
        /// </summary>
        private double opacityInDisabledMode = 0.5;

        private void LoadIcon()
        {
            // IconSource must be an absolute URI string, because new Uri throws on a null,
            // relative or malformed value, and that exception leaves the Loaded handler.
            this.enabledIconSource = new BitmapImage(new Uri(this.IconSource));
            // use the same icon for the disabled button
            this.disabledIconSource = enabledIconSource;

            // update the icon to be the enabled/disabled version
            ChangeColorMode();
        }

        /// <summary>
        /// Only the controls of the current mode are updated. Controls in the collapsed layouts
        /// keep whatever state they last had.
        /// </summary>
        private void ChangeColorMode()
        {
            switch (RenderingMode)
            {
                case ColorRenderingMode.FillWithText:
                    if (this.IsEnabled)
                    {
                        // Text turns black when enabled and gray when disabled, while the swatch
                        // fades to opacityInDisabledMode.
                        displayText.Foreground = Brushes.Black;
                        textedDemoColor.Opacity = 1;
                    }
                    else
                    {
                        displayText.Foreground = Brushes.Gray;
                        textedDemoColor.Opacity = opacityInDisabledMode;
                    }
                    break;
                case ColorRenderingMode.IconOnly:
                    if (this.IsEnabled)
                    {
                        plainIcon.Opacity = 1.0;
                        plainIcon.Source = enabledIconSource;
                    }
                    else
                    {
                        // LoadIcon stores one bitmap in both source fields, so the disabled icon
                        // differs from the enabled one only by its 0.5 opacity.
                        plainIcon.Opacity = opacityInDisabledMode;
                        plainIcon.Source = disabledIconSource;
                    }
                    break;
                case ColorRenderingMode.IconWithUnderline:
                    if (this.IsEnabled)
                    {
                        underlinedIcon.Source = enabledIconSource;
                        underlinedIcon.Opacity = 1;
                        iconedDemoColor.Opacity = 1;
                    }
                    else
                    {
                        // Here the underline swatch fades together with the icon, so both dim to
                        // the same 0.5.
                        underlinedIcon.Source = disabledIconSource;
                        underlinedIcon.Opacity = opacityInDisabledMode;
                        iconedDemoColor.Opacity = opacityInDisabledMode;
                    }
                    break;
            }
        }

        /// <summary>
        /// string version of a color
        /// decimal AARRGGBB value
        /// "0xAARRGGBB"
        /// "AARRGGBB"
        /// </summary>
        /// <param name="str">String format of the color</param>
        /// <returns>the string as a color brush</returns>
        public Brush StringToBrush(string str)
        {
            // Null, empty or all-whitespace text gives the shared transparent defaultBrush instead
            // of a new brush.
            if (string.IsNullOrEmpty(str))
            {
                return this.defaultBrush;
            }
            //strip off whitespace on both sides
            str = str.Trim();
            //check again. maybe it was just whitespace
            if (string.IsNullOrEmpty(str))
            {
                return this.defaultBrush;
            }

            uint colorInt;

            // Decimal is tried first, so digits-only text such as "16711680" is read as decimal
            // 0x00FF0000, not as hex. Only text with hex letters or a "0x" prefix reaches the hex
            // parse.
            if (!UInt32.TryParse(str, out colorInt))
            {
                //try parsing as hex value
                try
                {
                    //if the string starts with "0x" remove it
                    if (str.StartsWith("0x"))
                    {
                        str = str.Substring(2, str.Length - 2);
                    }

                    // A value past 32 bits, in decimal or in hex, gives defaultBrush too.
                    colorInt = UInt32.Parse(str, System.Globalization.NumberStyles.HexNumber);
                }
                catch (Exception ex) when (ex is FormatException || ex is OverflowException)
                {
                    // couldn't figure out  - return the default color
                    return this.defaultBrush;
                }
            }

            // Bytes are taken from high to low as AARRGGBB. "0x80FF0000" gives a=0x80, r=0xFF,
            // g=0, b=0, a half-transparent red. Six-digit hex such as "FF00FF" leaves a=0, so the
            // brush is fully transparent.
            byte a = (byte)((colorInt >> 24) & 0xff);
            byte r = (byte)((colorInt >> 16) & 0xff);
            byte g = (byte)((colorInt >> 8) & 0xff);
            byte b = (byte)((colorInt) & 0xff);

            Color solidColor = Color.FromArgb(a, r, g, b);

            // A new brush is created on each successful parse. Only the fallback path returns the
            // shared instance.
            return new SolidColorBrush(solidColor);
        }

        #region INotifyPropertyChanged Members

        /// <summary>
        /// Event to warn other components that some property on this component changed
        /// </summary>
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        private void NotifyPropertyChanged(string propName)
        {
            // Does nothing while no one has subscribed.
            if (null != PropertyChanged)
            {
                PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propName));
            }
        }

        #endregion

        private void ColorPopup_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            // Marking the preview press handled keeps the popup's normal mouse handling from
            // running while a command is in progress. At other times the press passes through
            // untouched.
            if (LayerUtil.IsAcadCommandInProgress())
            {
                e.Handled = true;
                return;
            }
        }

        /// <summary>
        /// Read through RenderingMode. FillWithText uses displayText and textedDemoColor.
        /// IconWithUnderline uses underlinedIcon and iconedDemoColor, and may show the expression
        /// rectangle. IconOnly uses plainIcon alone.
        /// </summary>
        public enum ColorRenderingMode
        {
            FillWithText,
            IconWithUnderline,
            IconOnly
        };
    }
}
