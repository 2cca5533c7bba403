/*
 * WPF control that shows the current workflow item and a drop-down list of items. Its look comes
 * from a default style keyed on its own type. ItemsSource and Current can be given as binding
 * objects, which are attached when the template is applied. Every change of Current raises
 * CurrentChanged, which WorkflowListBox uses to move its current-item marker. On Loaded and
 * Unloaded the control initializes or uninitializes a WorkflowCombo found in its DataContext.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;
using System.Windows.Data;
using Autodesk.Map.Ribbon;

namespace Autodesk.Map.Ribbon
{
    /// <summary>
    /// Control for choosing a WorkflowComboStack item from a drop down list
    /// </summary>
    public class WorkflowComboBox : Control,INotifyPropertyChanged
    {
        //Default Values
        internal static readonly double DefaultSelectedItemWidth = 120;
        internal static readonly double DefaultDropDownHeight = 180;
        internal static readonly double DefaultDropDownWidth = 200;

        /// <summary>
        /// Changing IsDropDownOpen or any of the three size properties re-arranges both this
        /// control and its parent, so the ribbon lays out again when the drop-down opens or changes
        /// size.
        /// </summary>
        public static readonly DependencyProperty IsDropDownOpenProperty = DependencyProperty.Register("IsDropDownOpen", typeof(bool), typeof(WorkflowComboBox),
            new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsArrange | FrameworkPropertyMetadataOptions.AffectsParentArrange));

        public static readonly DependencyProperty SelectedItemWidthProperty = DependencyProperty.Register("SelectedItemWidth", typeof(double), typeof(WorkflowComboBox),
            new FrameworkPropertyMetadata(DefaultSelectedItemWidth, FrameworkPropertyMetadataOptions.AffectsArrange | FrameworkPropertyMetadataOptions.AffectsParentArrange));

        public static readonly DependencyProperty DropDownHeightProperty = DependencyProperty.Register("DropDownHeight", typeof(double), typeof(WorkflowComboBox),
            new FrameworkPropertyMetadata(DefaultDropDownHeight, FrameworkPropertyMetadataOptions.AffectsArrange | FrameworkPropertyMetadataOptions.AffectsParentArrange));

        public static readonly DependencyProperty DropDownWidthProperty = DependencyProperty.Register("DropDownWidth", typeof(double), typeof(WorkflowComboBox),
          new FrameworkPropertyMetadata(DefaultDropDownWidth, FrameworkPropertyMetadataOptions.AffectsArrange | FrameworkPropertyMetadataOptions.AffectsParentArrange));


        /// <summary>
        /// ItemsSourceBinding and CurrentBinding hold binding definitions, not values.
        /// OnApplyTemplate attaches them to ItemsSource and Current.
        /// </summary>
        public static readonly DependencyProperty ItemsSourceBindingProperty = DependencyProperty.Register("ItemsSourceBinding", typeof(BindingBase), typeof(WorkflowComboBox),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsMeasure));

        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register("ItemsSource", typeof(System.Collections.IEnumerable), typeof(WorkflowComboBox), 
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsMeasure));

        /// <summary>
        /// Current is the only property here with a change callback. Any change of its value,
        /// whether set directly or through a binding, raises CurrentChanged.
        /// </summary>
        public static readonly DependencyProperty CurrentProperty = DependencyProperty.Register("Current", typeof(object), typeof(WorkflowComboBox),
          new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender, OnCurrentChanged));

        public static readonly DependencyProperty CurrentBindingProperty = DependencyProperty.Register("CurrentBinding", typeof(BindingBase), typeof(WorkflowComboBox),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsMeasure));


        #region Public Properties
        public bool IsDropDownOpen
        {
            get
            {
                return (bool)GetValue(IsDropDownOpenProperty);
            }
            set
            {
                SetValue(IsDropDownOpenProperty, value);
            }
        }

        public BindingBase ItemsSourceBinding
        {
            get
            {
                return (BindingBase)GetValue(ItemsSourceBindingProperty);
            }
            set
            {
                SetValue(ItemsSourceBindingProperty, value);
            }
        }

        public System.Collections.IEnumerable ItemsSource
        {
            get
            {
                return (System.Collections.IEnumerable)GetValue(ItemsSourceProperty);
            }
            set
            {
                SetValue(ItemsSourceProperty, value);
            }
        }

        /// <summary>
        /// The width of the selected item
        /// </summary>
        public double SelectedItemWidth
        {
            get
            {
                return (double)GetValue(SelectedItemWidthProperty);
            }
            set
            {
                SetValue(SelectedItemWidthProperty, value);
            }
        }

        /// <summary>
        /// Height of the dropdown when its open
        /// </summary>
        public double DropDownHeight
        {
            get
            {
                return (double)GetValue(DropDownHeightProperty);
            }
            set
            {
                SetValue(DropDownHeightProperty, value);
            }
        }

        /// <summary>
        /// Width of the dropdown when its open
        /// </summary>
        public double DropDownWidth
        {
            get
            {
                return (double)GetValue(DropDownWidthProperty);
            }
            set
            {
                SetValue(DropDownWidthProperty, value);
            }
        }

        /// <summary>
        /// The data binder that determines the current item
        /// </summary>
        public BindingBase CurrentBinding
        {
            get
            {
                return (BindingBase)GetValue(CurrentBindingProperty);
            }
            set
            {
                SetValue(CurrentBindingProperty, value);
            }
        }

        /// <summary>
        /// The current item
        /// </summary>
        public object Current
        {
            get
            {
                return GetValue(CurrentProperty);

            }
            set
            {
                SetValue(CurrentProperty, value);
            }
        }

        #endregion

        #region Events (CurrentChanged & PropertyChanged)
        private EventHandler currentChanged;
        /// <summary>
        /// On change of the current item
        /// </summary>
        public event EventHandler CurrentChanged
        {
            // The handler is combined into a new delegate and swapped in with CompareExchange. If
            // another add or remove changed the field in the meantime, the loop reads the new
            // value and tries again.
            add
            {
                EventHandler previousHandler;
                EventHandler currentHandler = currentChanged;
                do
                {
                    previousHandler = currentHandler;
                    EventHandler combinedHandler
                        = (EventHandler)System.Delegate.Combine(previousHandler, value);
                    currentHandler = System.Threading.Interlocked.CompareExchange(ref currentChanged, combinedHandler, previousHandler);
                } while (currentHandler != previousHandler);
            }
            // Delegate.Remove returns the list unchanged when the handler is not in it, so
            // removing an unknown handler has no effect.
            remove
            {
                EventHandler previousHandler;
                EventHandler currentHandler = currentChanged;
                do
                {
                    previousHandler = currentHandler;
                    EventHandler removedHandler
                        = (EventHandler)System.Delegate.Remove(previousHandler, value);
                    currentHandler = System.Threading.Interlocked.CompareExchange(ref currentChanged, removedHandler, previousHandler);
                } while (currentHandler != previousHandler);
            }
        }


        private PropertyChangedEventHandler propertyChanged;
        /// <summary>
        /// Uses the same retry pattern as CurrentChanged. It is raised only through
        /// NotifyPropertyChanged.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged
        {
            add
            {
                PropertyChangedEventHandler previousHandler;
                PropertyChangedEventHandler currentHandler = propertyChanged;
                do
                {
                    previousHandler = currentHandler;
                    PropertyChangedEventHandler combinedHandler
                        = (PropertyChangedEventHandler)System.Delegate.Combine(previousHandler, value);
                    currentHandler = System.Threading.Interlocked.CompareExchange(ref propertyChanged, combinedHandler, previousHandler);
                } while (currentHandler != previousHandler);
            }
            remove
            {
                PropertyChangedEventHandler previousHandler;
                PropertyChangedEventHandler currentHandler = propertyChanged;
                do
                {
                    previousHandler = currentHandler;
                    PropertyChangedEventHandler removedHandler
                        = (PropertyChangedEventHandler)System.Delegate.Remove(previousHandler, value);
                    currentHandler = System.Threading.Interlocked.CompareExchange(ref propertyChanged, removedHandler, previousHandler);
                } while (currentHandler != previousHandler);
            }
        }

        #endregion

        /// <summary>
        /// Static constructor.  Registers the default style of the control
        /// </summary>
        static WorkflowComboBox()
        {
            // Makes the default style lookup use this type, so the theme style keyed by
            // WorkflowComboBox provides the template that OnApplyTemplate works on.
            FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(typeof(WorkflowComboBox), new FrameworkPropertyMetadata(typeof(WorkflowComboBox)));
        }

        public WorkflowComboBox()
        {
            // The tooltip and its text are set once here and do not depend on the DataContext.
            ToolTip = new Autodesk.Internal.Windows.ToolTip();
            Autodesk.Internal.Windows.ToolTip tooltip = ToolTip as Autodesk.Internal.Windows.ToolTip;
            tooltip.Content = Resource.Available_Workflows;

            // These handlers tie the view-model's setup to the control being in the tree. A WPF
            // element can load and unload more than once, so Initialize and Uninitialize may run
            // repeatedly.
            Loaded += new RoutedEventHandler(WorkflowComboBox_Loaded);
            Unloaded += new RoutedEventHandler(WorkflowComboBox_Unloaded);
        }

        void WorkflowComboBox_Loaded(object sender, RoutedEventArgs e)
        {
            // Does nothing when the DataContext is not a WorkflowCombo, including when it is null.
            WorkflowCombo ctrlViewModel = this.DataContext as WorkflowCombo;
            if (ctrlViewModel != null)
            {
                ctrlViewModel.Initialize();
            }
        }

        void WorkflowComboBox_Unloaded(object sender, RoutedEventArgs e)
        {
            WorkflowCombo ctrlViewModel = this.DataContext as WorkflowCombo;
            if (ctrlViewModel != null)
            {
                ctrlViewModel.Uninitialize();
            }
        }


        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // The stored bindings are attached only once a template is applied, so setting
            // ItemsSourceBinding or CurrentBinding has no effect before that. SetBinding replaces
            // any binding attached by an earlier template.
            if (ItemsSourceBinding != null)
            {
                SetBinding(ItemsSourceProperty, ItemsSourceBinding);
            }
              
            if (CurrentBinding != null)
            {
                SetBinding(CurrentProperty,CurrentBinding);
            }
        }

        /// <summary>
        /// Hands the metadata callback to the instance whose Current changed.
        /// </summary>
        private static void OnCurrentChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            WorkflowComboBox Owner = sender as WorkflowComboBox;
            Owner.OnCurrentChanged(e);
        }

       /// <summary>
       /// The old and new values in e are not passed on; handlers read Current themselves.
       /// </summary>
       private void OnCurrentChanged(DependencyPropertyChangedEventArgs e)
        {
            if (currentChanged != null)
                currentChanged(this, new EventArgs());
        }


        /// <summary>
        /// None of the setters in this class call this; the dependency properties report their own
        /// changes through WPF.
        /// </summary>
        protected internal void NotifyPropertyChanged(string propertyName)
        {
            if (propertyChanged != null)
                propertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
