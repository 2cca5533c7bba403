/*
 * Ribbon combo box that lists recently used workflow files, most recent first, and persists that
 * list through WorkflowCmdStorage. Initialize fills the items from the stored MRU list and selects
 * the top one, and Uninitialize writes the file names back. Choosing an item moves it to the top
 * and reports it to WorkflowCmdStorage. Workflow changes raised by WorkflowCmdStorage add or
 * select items here. A reusable placeholder item, newItem, shows the text from a Modify change; it
 * has no file name, is never reported or saved, and is removed whenever a real file item is added
 * or selected.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using Autodesk.Windows;
using System.ComponentModel;
using System.IO;
using AcMapRibbonWrapper;

namespace Autodesk.Map.Ribbon
{
    public class WorkflowCombo : RibbonItem
    {
        /// <summary>
        /// Default size of the selected text box
        /// </summary>
        private Double mfSelectedItemWidth = WorkflowComboBox.DefaultSelectedItemWidth;
        /// <summary>
        /// Default height of the dropdown list
        /// </summary>
        private Double mfDropDownHeight = WorkflowComboBox.DefaultDropDownHeight;
        /// <summary>
        /// Default width of the dropdown list
        /// </summary>
        private Double mfDropDownWidth = WorkflowComboBox.DefaultDropDownWidth;

        /// <summary>
        /// Maximum number of items; AddItem trims the list to it, and it starts at
        /// WorkflowCmdStorage.MaxOfMRU.
        /// </summary>
        private int mItemsLimit = WorkflowCmdStorage.MaxOfMRU;

        private object mCurrent;
        private BindingBase mCurrentBinding;
        private BindingBase mItemsBinding;

        /// <summary>
        /// Placeholder reused for every Modify change. OnCurrentChanged ignores it, so selecting it
        /// neither reorders the list nor updates WorkflowCmdStorage.
        /// </summary>
        WorkflowComboItem newItem = new WorkflowComboItem();

        /// <summary>
        /// All items in the dropdown list.
        /// </summary>
        private ObservableCollection<object> mItems = new ObservableCollection<object>();

        public WorkflowCombo()
        {
            ResizeStyle = RibbonItemResizeStyles.StretchHorizontally | RibbonItemResizeStyles.NoResizeRemainingSize;
            WorkflowCmdStorage.CurrentWorkflowChanged += new OnCurrentWorkflowChanged(WorkflowCmdStorage_CurrentWorkflowChanged);
        }

        /// <summary>
        /// Create adds the file without selecting it. Modify puts the placeholder with the new text
        /// at the top and selects it. SwitchSaveAs and SwitchOpen add the file and select it if it
        /// exists on disk. SuppressedCurrentWorkflowChanged stays set while these updates run,
        /// including any WorkflowCmdStorage.UpdateCurrent call that selecting an item triggers, and
        /// is cleared afterwards.
        /// </summary>
        void WorkflowCmdStorage_CurrentWorkflowChanged(object sender, WorkflowChangedEventArgs args)
        {
            if (args.ChangedType == WorkflowChangedType.None)
                return;

            WorkflowCmdStorage.SuppressedCurrentWorkflowChanged = true;
            if (args.ChangedType == WorkflowChangedType.Create)
            {
                AddItem(args.NewValue);
            }
            else if (args.ChangedType == WorkflowChangedType.Modify)
            {
                newItem.Text = args.NewValue;
                // newItem is one reused object, so once it is in the list it is not inserted
                // again.
                if(!Items.Contains(newItem))
                    Items.Insert(0, newItem);
                Current = newItem;
            }
            else if (args.ChangedType == WorkflowChangedType.SwitchSaveAs
                    || args.ChangedType == WorkflowChangedType.SwitchOpen )
            {
                WorkflowComboItem wcmItem = AddItem(args.NewValue);
                if (wcmItem != null)
                    Current = wcmItem;
            }

            WorkflowCmdStorage.SuppressedCurrentWorkflowChanged = false;
        }

        public Double SelectedItemWidth
        {
            get { return mfSelectedItemWidth; }
            set
            {
                if (mfSelectedItemWidth != value)
                {
                    mfSelectedItemWidth = value;
                    NotifyPropertyChanged("SelectedItemWidth");
                }
            }
        }

        public Double DropDownWidth
        {
            get { return mfDropDownWidth; }
            set
            {
                if (mfDropDownWidth != value)
                {
                    mfDropDownWidth = value;
                    NotifyPropertyChanged("DropDownWidth");
                }
            }
        }

        public Double DropDownHeight
        {
            get { return mfDropDownHeight; }
            set
            {
                if (mfDropDownHeight != value)
                {
                    mfDropDownHeight = value;
                    NotifyPropertyChanged("DropDownHeight");
                }
            }
        }
    
        public int ItemsLimit
        {
            get { return mItemsLimit; }
            set
            {
                if (mItemsLimit != value)
                {
                    mItemsLimit = value;
                    NotifyPropertyChanged("ItemsLimit");
                }
            }
        }
        public ObservableCollection<object> Items
        {
            get { return mItems; }
            private set
            {
                if (object.ReferenceEquals(mItems, value))
                    return;

                mItems = value;
                NotifyPropertyChanged("Items");
            }
        }
        public BindingBase ItemsBinding
        {
            get { return mItemsBinding; }
            set
            {
                if (object.ReferenceEquals(mItemsBinding, value))
                    return;

                // Setting a non-null binding empties the local items so they are not shown
                // alongside the bound ones; clearing the binding leaves Items as it is.
                if (value != null)
                {
                    // Clear item collection if data binding is used
                    // otherwise items will still be displayed
                    if (Items.Count > 0)
                        Items.Clear();
                }
                mItemsBinding = value;
                NotifyPropertyChanged("ItemsBinding");
            }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DefaultValue(null)]
        public object Current
        {
            get { return mCurrent; }
            set
            {
                if (object.ReferenceEquals(mCurrent, value))
                    return;

                // OnCurrentChanged runs before mCurrent is replaced, so Items is reordered before
                // the new selection is stored and announced. A null value is stored without any
                // reordering.
                OnCurrentChanged(value);
                mCurrent = value;
                NotifyPropertyChanged("Current");
            }
        }

        public BindingBase CurrentBinding
        {
            get { return mCurrentBinding; }
            set
            {
                if (object.ReferenceEquals(mCurrentBinding, value))
                    return;
                mCurrentBinding = value;
                NotifyPropertyChanged("CurrentBinding");
            }
        }

        public override void CopyFrom(RibbonItem source)
        {
            base.CopyFrom(source);

            WorkflowCombo wcmbSource = source as WorkflowCombo;
            if (wcmbSource != null)
            {
                DropDownWidth = wcmbSource.DropDownWidth;
                DropDownHeight = wcmbSource.DropDownHeight;
                SelectedItemWidth = wcmbSource.SelectedItemWidth;

                // The existing collection object is refilled rather than replaced, so anything
                // bound to Items keeps the same collection.
                Items.Clear();
                foreach (object o in wcmbSource.Items)
                {
                    Items.Add(o);
                }

                // Current is set after the items so OnCurrentChanged can find it in the list.
                // ItemsBinding is set last, and when the source has a binding it clears the items
                // just copied.
                Current = wcmbSource.Current;
                ItemsBinding = wcmbSource.ItemsBinding;
                CurrentBinding = wcmbSource.CurrentBinding;
            }
        }

        public void Initialize()
        {
            ArrayList saveList = WorkflowCmdStorage.MRUList;

            // Walks the stored list backwards because AddItem inserts at index 0; a saved list A,
            // B, C ends up as items A, B, C with A on top.
            for (int i = saveList.Count - 1; i >= 0; i--)
            {
                string fileName = saveList[i]as string;
                // Empty entries are skipped, and AddItem drops files that no longer exist.
                if (string.IsNullOrEmpty(fileName))
                    continue;

                AddItem(fileName);
            }

            if (Items.Count > 0)
            {
                // Selecting the top item reports its file to WorkflowCmdStorage through
                // OnCurrentChanged.
                Current = Items[0];
            }
        }

        public void Uninitialize()
        {
            FlushToRegistry();
        }

        protected void OnCurrentChanged(object newValue)
        {
            // Suppress any change when no item is specified
            if (newValue == null)
                return;
            if (newValue == newItem)
                return;

            // Move the specified item to the top of the list
            RemoveNewItem();

            // The value must already be in Items; once the placeholder is removed, it is moved to
            // index 0.
            Items.Move(Items.IndexOf(newValue), 0);

            string fn = (newValue as WorkflowComboItem).FileName;
            // The change type None is the one WorkflowCmdStorage_CurrentWorkflowChanged returns on
            // at once, should it come back in an event.
            WorkflowCmdStorage.UpdateCurrent(fn, WorkflowChangedType.None);
        }

        private void FlushToRegistry()
        {
            ArrayList saveList = new ArrayList();

            // Saves in display order, most recent first, which is the order Initialize restores.
            // Items without a file name, such as the placeholder, are left out.
            foreach (Object obj in Items)
            {
                WorkflowComboItem item = obj as WorkflowComboItem;
                if (item != null && !string.IsNullOrEmpty(item.FileName))
                {
                    saveList.Add(item.FileName);
                }
            }

            WorkflowCmdStorage.MRUList = saveList;
        }

        /// <summary>
        /// Remove NewItem if it exists.
        /// </summary>
        private void RemoveNewItem()
        {
            Items.Remove(newItem);
        }

        /// <summary>
        /// If fileName for the new item already exists in the collection, the item will be moved to the top of the list.
        /// </summary>
        /// <param name="fileName">full path of a workflow file </param>
        public WorkflowComboItem AddItem(string fileName)
        {
            // Returns null without touching the list when the file does not exist.
            FileInfo fileInfo = new FileInfo(fileName);
            if (!fileInfo.Exists)
            {
                return null;
            }

            RemoveNewItem();

            WorkflowComboItem item = null;
            bool bExists = false;

            foreach (Object obj in Items)
            {
                item = obj as WorkflowComboItem;
                // File names are compared case-insensitively, so a path that differs only in case
                // moves the existing item instead of adding a duplicate.
                if (String.Compare(item.FileName, fileName, true) == 0)
                {
                    bExists = true;
                    break;
                }
            }

            if (bExists)
            {
                // The dropdown item already exists, then move it to the top of the list
                int tIndex = Items.IndexOf(item);
                if (tIndex != 0)
                {
                    Items.Move(tIndex, 0);
                }
            }
            else
            {
                // Add the new item
                item = new WorkflowComboItem();
                // The display text is the file name without its extension; a path ending in
                // Survey.xml gives Survey. FileName and Description keep the full path.
                item.Text = fileInfo.Name.Remove(fileInfo.Name.LastIndexOf(fileInfo.Extension));
                item.FileName = fileInfo.FullName;
                item.Description = fileInfo.FullName;
                Items.Insert(0, item);
            }

            // Trim to the limit
            if (Items.Count > mItemsLimit)
            {
                Items.RemoveAt(Items.Count - 1);
            }

            return item;
        }
    }

    /// <summary>
    /// Dropdown entry whose FileName holds the full path used for matching and saving, while Text
    /// holds the name shown.
    /// </summary>
    public class WorkflowComboItem : RibbonItem
    {
        private string fileName;
        public string FileName
        {
            set { fileName = value; }
            get { return fileName; }
        }
    }
}
