/*
 * Drop-down list used inside the WorkflowComboBox template. It finds its combo box through
 * TemplatedParent and listens to its CurrentChanged. In response it marks the container of the
 * current item with the IsCurrent attached property and scrolls it into view. Static class
 * handlers on every ListBoxItem make hover and keyboard focus select items and clear the selection
 * when the mouse leaves. A left press makes the item the combo's Current and closes the drop-down.
 * Each handler acts only on items inside a WorkflowListBox.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;

namespace Autodesk.Map.Ribbon
{
    /// <summary>
    /// The List for the WorkFlow combo control - the list for the drop down list
    /// </summary>
    internal class WorkflowListBox : System.Windows.Controls.ListBox
    {
        /// <summary>
        /// Container that currently carries IsCurrent. It is kept so the flag can be cleared when
        /// Current moves, and so Right or Down can send focus to it.
        /// </summary>
        private System.Windows.Controls.ListBoxItem mCurrentItem;
        private WorkflowComboBox mWFComboControl;
        public WorkflowComboBox WorkflowComboControl
        {
            get
            {
                return mWFComboControl;
            }
            set
            {
                if (object.ReferenceEquals(mWFComboControl, value))
                {
                    return;
                }
                // The old combo is unsubscribed before the new one is subscribed, so only one
                // combo's CurrentChanged drives this list at a time.
                if (mWFComboControl != null)
                {
                    mWFComboControl.CurrentChanged -= WFComboControl_CurrentChanged;
                }
                mWFComboControl = value;
                if (mWFComboControl != null)
                {
                    mWFComboControl.CurrentChanged += WFComboControl_CurrentChanged;
                }
            }
        }

        /// <summary>
        /// Attached flag placed on a ListBoxItem container, not on the data item. It marks the
        /// combo's current entry and is kept apart from IsSelected, which follows hover and focus.
        /// </summary>
        public static readonly DependencyProperty IsCurrentProperty = DependencyProperty.RegisterAttached("IsCurrent", typeof(bool), typeof(WorkflowListBox),
           new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.None));

        #region Event Handlers
        static WorkflowListBox()
        {
            // Class handlers on ListBoxItem apply across the whole application, including lists
            // unrelated to this one. That is why each handler first looks for a WorkflowListBox
            // ancestor.
            EventManager.RegisterClassHandler(typeof(ListBoxItem), ListBoxItem.GotKeyboardFocusEvent, new RoutedEventHandler(OnItemGotKeyboardFocus));
            EventManager.RegisterClassHandler(typeof(ListBoxItem), ListBoxItem.MouseEnterEvent, new RoutedEventHandler(OnItemMouseEnter));
            EventManager.RegisterClassHandler(typeof(ListBoxItem), ListBoxItem.MouseLeaveEvent, new RoutedEventHandler(OnItemMouseLeave));
            EventManager.RegisterClassHandler(typeof(ListBoxItem), ListBoxItem.MouseLeftButtonDownEvent, new RoutedEventHandler(OnItemMouseLeftButtonDown));
        }

        /// <summary>
        /// When keyboard focus moves onto an item, the item becomes selected, so arrow keys move
        /// the highlight.
        /// </summary>
        private static void OnItemGotKeyboardFocus(object e, RoutedEventArgs args)
        {
            ListBoxItem item = e as ListBoxItem;
            WorkflowListBox list = GetAncestor(item, typeof(WorkflowListBox)) as WorkflowListBox;
            if (list != null && item != null && !item.IsSelected)
            {
                item.IsSelected = true;
            }
        }

        private static void OnItemMouseEnter(object e, RoutedEventArgs args)
        {
            ListBoxItem item = e as ListBoxItem;
            WorkflowListBox list = GetAncestor(item, typeof(WorkflowListBox)) as WorkflowListBox;
            if (item != null && list != null)
            {
                if (!item.IsSelected)
                {
                    item.IsSelected = true;

                }
                // Keyboard focus follows the mouse only while the drop-down is open.
                if (!item.IsKeyboardFocused && list.WorkflowComboControl != null && list.WorkflowComboControl.IsDropDownOpen)
                {
                    Keyboard.Focus(item);
                }
            }
        }

        private static void OnItemMouseLeave(object e, RoutedEventArgs args)
        {
            ListBoxItem item = e as ListBoxItem;
            WorkflowListBox list = GetAncestor(item, typeof(WorkflowListBox)) as WorkflowListBox;
            if (item != null && list != null)
            {
                // Leaving any item clears the whole selection, so the highlight shows only while
                // the pointer is over an item.
                list.SelectedItem = null;
            }
        }

        private static void OnItemMouseLeftButtonDown(object e, RoutedEventArgs args)
        {
            ListBoxItem item = e as ListBoxItem;
            WorkflowListBox list = GetAncestor(item, typeof(WorkflowListBox)) as WorkflowListBox;
            if (item != null && list != null)
            {
                WorkflowComboItem comboItem = item.DataContext as WorkflowComboItem;
                // The press is ignored when the item's DataContext is not a WorkflowComboItem or
                // when the list has no combo.
                if (comboItem == null || list.WorkflowComboControl == null)
                {
                    return; //shouldn't happen, but stay on the safe side
                }
                // Setting Current raises CurrentChanged right away, and that runs
                // WFComboControl_CurrentChanged to move IsCurrent before the drop-down is closed.
                list.WorkflowComboControl.Current = comboItem;
                list.WorkflowComboControl.IsDropDownOpen = false;
            }

        }
        #endregion

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            WorkflowComboControl = TemplatedParent as WorkflowComboBox;
        }

        /// <summary>
        /// The current marker is synced after the base measure, because containers are generated
        /// during measure and ContainerFromItem returns null before then.
        /// </summary>
        protected override Size MeasureOverride(Size constraint)
        {
            Size desiredSize = base.MeasureOverride(constraint);
            if (WorkflowComboControl != null)
            {
                SetCurrent(WorkflowComboControl.Current);
            }

            return desiredSize;
        }




        protected override void OnLostKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            base.OnLostKeyboardFocus(e);
            SelectedItem = null; // Reset SelectedItem and allow selection only with IsDropDownOpen
        }

        protected override void OnMouseLeave(MouseEventArgs e)
        {
            base.OnMouseLeave(e);
            // When focus sits on one of the items as the mouse leaves, focus goes back to the list
            // itself. OnPreviewKeyDown needs the list to hold focus before it acts.
            if (!IsKeyboardFocused && IsKeyboardFocusWithin)
            {
                Keyboard.Focus(this);
            }
        }

        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            base.OnPreviewKeyDown(e);
            // Expects WorkflowComboControl to be set. Right and Down move focus onto the current
            // item's container. Other keys, a closed drop-down, or focus on an item leave the
            // default handling in place.
            if (WorkflowComboControl.IsDropDownOpen && IsKeyboardFocused)
            {
                switch (e.Key)
                {
                    case Key.Right:
                    case Key.Down:
                        if (mCurrentItem != null)
                        {
                            Keyboard.Focus(mCurrentItem);
                            e.Handled = true;
                        }
                        break;
                }
            }
        }

        private void WFComboControl_CurrentChanged(object sender, EventArgs e)
        {
            if (WorkflowComboControl != null)
            {
                SetCurrent(WorkflowComboControl.Current);
                // After the marker moves, the selected item (now Current) is scrolled into view.
                if (SelectedItem != null) ScrollIntoView(SelectedItem);
            }
        }

        public void SetCurrent(object item)
        {
            // SelectedItem is taken from Current, while the container lookup uses item; the
            // callers in this class pass Current for both. WorkflowComboControl must not be null.
            SelectedItem = WorkflowComboControl.Current;
            ListBoxItem listBoxItem = ItemContainerGenerator.ContainerFromItem(item) as ListBoxItem;
            // The flag moves only when a container exists and differs from the last one. When no
            // container has been generated for the item, the old marker stays until a later
            // measure finds one.
            if (listBoxItem != null && !object.ReferenceEquals(listBoxItem, mCurrentItem))
            {
                if (mCurrentItem != null)
                {
                    SetIsCurrent(mCurrentItem, false);
                }
                SetIsCurrent(listBoxItem, true);
                mCurrentItem = listBoxItem;
            }
        }

        public static void SetIsCurrent(DependencyObject element, Boolean value)
        {
            element.SetValue(IsCurrentProperty, value);
        }

        public static Boolean GetIsCurrent(DependencyObject element)
        {
            return (Boolean)element.GetValue(IsCurrentProperty);
        }

        public static Visual GetAncestor(Visual element, Type type)
        {
            // Tests the element itself first, then each visual parent. Returns null when element
            // is null or not a FrameworkElement, or when the walk reaches a parent that is not a
            // FrameworkElement before a match.
            for (FrameworkElement ancestor = element as FrameworkElement; ancestor != null; ancestor = VisualTreeHelper.GetParent(ancestor) as FrameworkElement)
            {
                if (type.IsInstanceOfType(ancestor))
                {
                    return ancestor;
                }
            }
            return null;
        }
    }
}
