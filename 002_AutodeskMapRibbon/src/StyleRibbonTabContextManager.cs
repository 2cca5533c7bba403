/*
 * Keeps the style ribbon tab in step with the current map layer. A static constructor creates the
 * shared StyleTabContext and subscribes to the StyleRibbonInfoAccessor selection and scale events.
 * When the map resource service is available, it also listens for added or modified resources and
 * loads the current layer definition once. Resource events that pass the ribbon-origin flags are
 * matched against the current layer and handed to StyleRibbonInfoAccessor as changes made by
 * others. StyleTabContext then pushes the current vector layer and scale range to its style, label
 * and geometry panels, and relays symbol model changes back through the accessor.
 */
using System;
using System.ComponentModel;
using System.Windows;
using ACRibbonMC = Autodesk.Private.Windows;
using Autodesk.Gis.UI.EnhancedStyleEditor.InfoAccessor;
using Autodesk.Gis.Map.Platform;
using Autodesk.Gis.ObjectModels.LayerDefinition;
using OSGeo.MapGuide;
using Autodesk.Gis.UI.EnhancedStyleEditor.ViewModel;
using Autodesk.Spatial.Studio.UI;
using System.Xml;

namespace Autodesk.Map.Ribbon
{
    /// <summary>
    /// Stores whole information shared by all RibbonTabSections including:
    ///         StylePanelContext, GeometryPanelContext, and LabelPanelContext
    /// </summary>
    public sealed class StyleRibbonTabContextManager
    {
        /// <summary>
        /// Instance carries no state; all shared data lives in static members, including
        /// CurrentStyleTab.
        /// </summary>
        public static StyleRibbonTabContextManager Instance = new StyleRibbonTabContextManager();
        public static StyleTabContext CurrentStyleTab { get; private set; }

        private static AcMapResourceService mapResService = null;

        private StyleRibbonTabContextManager() { }

        static StyleRibbonTabContextManager()
        {
            CurrentStyleTab = new StyleTabContext();
            //Register static event handlers
            StyleRibbonInfoAccessor.SelectedLayerChanged += new EventHandler(StyleRibbonInfoAccessor_SelectedLayerChanged);
            StyleRibbonInfoAccessor.CurrentScaleChanged += new EventHandler(StyleRibbonInfoAccessor_CurrentScaleChanged);
            
            //Handles resource changed notification
            mapResService = AcMapServiceFactory.GetService(AcMapServiceName.ResourceService) as AcMapResourceService;
            // Without the resource service, none of the subscriptions below are made and no
            // initial load happens; only the selection and scale handlers stay active.
            if (mapResService == null)
                return;

            mapResService.ResourceModified += new ResourceModifiedHandler(OnResourceChanged);
            mapResService.ResourceAdded += new ResourceAddedHandler(OnResourceChanged);

            ForceToUpdateViewService.SelectedLayerChangedEvent += new EventHandler(ForceToUpdateViewService_SelectedLayerChanged);
            
            //on map load, there is no update on resource changed event, so force to the map llayerdefinition at the this beginning
            ForceUpdateLayerDefinition();
        }

        private static void ForceToUpdateViewService_SelectedLayerChanged(object sender, EventArgs e)
        {
            StyleRibbonInfoAccessor.ForceToUpdateSelectedLayer();
        }

        private static void OnResourceChanged(object sender, AcMapResourceEventArgs args)
        {
            // A change is processed unless it came from the ribbon with neither the symbol combo
            // flag nor the editor-by-ribbon flag set. For example, IsChangeFromRibbon true with
            // both other flags false skips it. A symbol change seen by
            // CurrentLayerDef_ModelChanged sets IsChangedByRibbonSymbolCombo, so the following
            // resource change is processed, and the flag is cleared when that resource matches the
            // current layer.
            if (StyleRibbonInfoAccessor.IsChangedByRibbonSymbolCombo || StyleRibbonInfoAccessor.IsChangeFromEditorByRibbon
                    || !StyleRibbonInfoAccessor.IsChangeFromRibbon)
            {
                OnResourceChangedOutsideStyleRibbon(args.ResourceIdentifier);
            }
        }


        private static void OnResourceChangedOutsideStyleRibbon(OSGeo.MapGuide.MgResourceIdentifier resId)
        {
            if (resId == null || mapResService == null)
                return;

            // Matching is by resource name and type only; a matching LayerDefinition is re-read
            // from the repository and parsed into a new LayerDefinition object.
            if (resId.Name == StyleRibbonInfoAccessor.CurrentLayerName && resId.ResourceType == "LayerDefinition")
            {
                MgByteReader reader = mapResService.GetResourceContent(resId);
                if (reader == null)
                    return;

                string content;
                try
                {
                    content = reader.ToString();
                    LayerDefinition newLayerDef = new LayerDefinition(content);
                    StyleRibbonInfoAccessor.NotifyCurrentLayerContentChangedByOthers(newLayerDef);//Notifies the layer is changed by others when the resource is changed
                    StyleRibbonInfoAccessor.IsChangedByRibbonSymbolCombo = false;
                }
                finally
                {
                    // The reader is disposed even when parsing or notification throws; the
                    // exception still propagates to the caller.
                    reader.Dispose();
                }

            }
            else
            {
                // Otherwise the change may concern the resource behind the current layer's vector
                // definition. In that case the existing definition object, not a re-read copy, is
                // passed on.
                if (StyleRibbonInfoAccessor.CurrentLayerDef == null)
                    return;

                VectorLayerDefinition tempVecLayer = StyleRibbonInfoAccessor.CurrentLayerDef.BaseLayerDefinition as VectorLayerDefinition;
                if (tempVecLayer == null)
                    return;

                if (tempVecLayer.ResourceId == resId.ToString())
                {//current layer def resource id == the resource that is changed
                    StyleRibbonInfoAccessor.NotifyCurrentLayerContentChangedByOthers(StyleRibbonInfoAccessor.CurrentLayerDef);//Notifies the layer is changed by others when the resource is changed
                    StyleRibbonInfoAccessor.IsChangedByRibbonSymbolCombo = false;
                }
            }

        }

        public static void ForceUpdateLayerDefinition()
        {
            MgByteReader reader = mapResService.EnumerateResources(new MgResourceIdentifier("Library://"), -1, "LayerDefinition");
            if (reader == null)
                return;

            try
            {
                XmlDocument doc = new XmlDocument();
                // With no resolver, LoadXml does not fetch external DTDs or entities referenced by
                // the listing.
                doc.XmlResolver = null;
                doc.LoadXml(reader.ToString());

                XmlNodeList nodeList = doc.GetElementsByTagName("ResourceId");
                foreach (XmlNode node in nodeList)
                {
                    MgResourceIdentifier resId = new MgResourceIdentifier(node.InnerText);

                    // Only the name is compared, so when two library folders hold a layer of the
                    // same name, the first one listed wins.
                    if (resId.Name == StyleRibbonInfoAccessor.CurrentLayerName)
                    {
                        MgByteReader byteReader = mapResService.GetLatestResourceContent(resId, string.Empty);
                        if (byteReader != null)
                        {
                            using (byteReader)
                            {
                                LayerDefinition newLayerDef = new LayerDefinition(byteReader.ToString());
                                StyleRibbonInfoAccessor.NotifyCurrentLayerContentChangedByOthers(newLayerDef);//Notifies the layer is changed by others when the resource is changed
                            }
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
            }
            finally
            {
                reader.Dispose();
            }
        }

        /// <summary>
        /// Event handler while CurrentScale changed by others
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        static void StyleRibbonInfoAccessor_CurrentScaleChanged(object sender, EventArgs e)
        {
            // The scale event and the selected-layer event below both lead to the same full resync
            // of every panel.
            if (CurrentStyleTab != null)
                CurrentStyleTab.SyncWithCurrentLayer();
        }

        /// <summary>
        /// Event handler while CurrentLayer changed by others
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        static void StyleRibbonInfoAccessor_SelectedLayerChanged(object sender, EventArgs e)
        {
            if (CurrentStyleTab != null)
                CurrentStyleTab.SyncWithCurrentLayer();
        }

    }    

    /// <summary>
    /// Holds the ribbon panel contexts of the style tab and routes the current layer and scale
    /// range to them.
    /// </summary>
    public sealed class StyleTabContext
    {
        /// <summary>
        /// Ribbon contextual styletab controls
        /// </summary>
        public StyleTabGeometryPanelContext GeometryPanelContext { get; set; }
        public StyleTabStylePanelContext StylePanelContext { get; set; }

        private StyleTabLabelPanelContext labelPanelForVectorLayer;
        private StyleTabLabelPanelContext labelPanelForTextLayer;
        public StyleTabLabelPanelContext LabelPanelContext
        {
            get
            {
                // The text label panel is returned only when IsCurrentLayerText has a value and it
                // is true; an unknown layer type (null) is treated as vector.
                if (StyleRibbonInfoAccessor.IsCurrentLayerText == null
                    || !StyleRibbonInfoAccessor.IsCurrentLayerText.Value)
                {//if current layer is not text, we return label panel for vector layer
                    return labelPanelForVectorLayer;
                }
                else
                {//Else, we return label panel for text layer
                    return labelPanelForTextLayer;
                }
            }
        }

        public void RegisterNewCreatedLabelPanel(StyleTabLabelPanelContext labelPanel)
        {
            // Panel names are matched case-insensitively. Any other name is stored as the vector
            // label panel, and registering again under the same kind replaces the earlier panel.
            if (labelPanel.Name.ToLower() == "labelforvector")
                labelPanelForVectorLayer = labelPanel;
            else if (labelPanel.Name.ToLower() == "labelfortext")
                labelPanelForTextLayer = labelPanel;
            else
                labelPanelForVectorLayer = labelPanel;
        }
        

        /// <summary>
        /// Sync control panes with current layer. 
        /// </summary>
        public void SyncWithCurrentLayer()
        {
            // Does nothing when there is no current vector layer definition, leaving the panels
            // and the symbol and label selection as they were.
            if (StyleRibbonInfoAccessor.CurrentVectorLayerDef == null)
                return;

            //Clear Symbol/Label selection
            StyleRibbonInfoAccessor.CurrentSymbolRuleVM = null;
            StyleRibbonInfoAccessor.CurrentLabelRuleVM = null;
            StyleRibbonInfoAccessor.ClearCurrentSymbolAndLabelIndexSelection();

            VectorLayerDefinition vecLayerDef = StyleRibbonInfoAccessor.CurrentVectorLayerDef;
            // The panels receive -1 when the accessor has no current scale range index.
            int vecSrIndex = -1;
            if (StyleRibbonInfoAccessor.CurrentVectorScaleRangeIndex != null)
                vecSrIndex = StyleRibbonInfoAccessor.CurrentVectorScaleRangeIndex.Value;
            //sync current layer for each ribbon panel
            if (StylePanelContext != null)
                StylePanelContext.OnCurrLayerChanged(vecLayerDef, vecSrIndex);

            if (LabelPanelContext != null)
                LabelPanelContext.OnCurrLayerChanged(vecLayerDef, vecSrIndex);

            if (GeometryPanelContext != null)
                GeometryPanelContext.OnCurrentLayerChanged(vecLayerDef, vecSrIndex);

            // Moves the ModelChanged subscription from the previously selected definition to the
            // current one when they differ. Removing the handler before adding it keeps at most
            // one subscription on the current definition, even when this runs repeatedly.
            if (StyleRibbonInfoAccessor.CurrentLayerDef != StyleRibbonInfoAccessor.PreviouslySelectedLayerDef)
            {
                if (StyleRibbonInfoAccessor.PreviouslySelectedLayerDef != null)
                    StyleRibbonInfoAccessor.PreviouslySelectedLayerDef.ModelChanged -= CurrentLayerDef_ModelChanged;

                if (StyleRibbonInfoAccessor.CurrentLayerDef != null)
                {
                    StyleRibbonInfoAccessor.CurrentLayerDef.ModelChanged -= CurrentLayerDef_ModelChanged;
                    StyleRibbonInfoAccessor.CurrentLayerDef.ModelChanged += CurrentLayerDef_ModelChanged;

                }            
            }
        }

        /// <summary>
        /// Relays a layer model change to the accessor with a flag that says whether to suppress
        /// regeneration. A change to SimpleSymbolDefinition or CompoundSymbolDefinition sets
        /// IsChangedByRibbonSymbolCombo, which lets OnResourceChanged process the resulting
        /// resource change. Regen is suppressed when the selected symbol rule asks for it, else
        /// when the selected label rule asks for it, and also when neither rule is selected; with
        /// both rules null the flag is true.
        /// </summary>
        private void CurrentLayerDef_ModelChanged(object sender, EventArgs e)
        {
            PropertyChangedEventArgs pc = e as PropertyChangedEventArgs;
            if (pc != null)
            {
                if (pc.PropertyName.Equals("SimpleSymbolDefinition")
                        || pc.PropertyName.Equals("CompoundSymbolDefinition"))//this means that we only change the resource for symbol change
                {
                    StyleRibbonInfoAccessor.IsChangedByRibbonSymbolCombo = true;
                }
            }

            bool isSuppressRegen = false;
            if (StyleRibbonInfoAccessor.CurrentSymbolRuleVM != null && StyleRibbonInfoAccessor.CurrentSymbolRuleVM.IsSuppressRegen)
            {
                isSuppressRegen = true;
            }
            else if (StyleRibbonInfoAccessor.CurrentLabelRuleVM != null && StyleRibbonInfoAccessor.CurrentLabelRuleVM.IsSuppressRegen)
            {
                isSuppressRegen = true;
            }
            
            //If in upgrade phase, suppress regen to skip some actions
            if(StyleRibbonInfoAccessor.CurrentSymbolRuleVM == null 
                    && StyleRibbonInfoAccessor.CurrentLabelRuleVM == null)
            {
                isSuppressRegen = true;
            }
            
            StyleRibbonInfoAccessor.NotifySymbolDefChangeOnCurrentLayer(sender, isSuppressRegen);
        }
    }


}
