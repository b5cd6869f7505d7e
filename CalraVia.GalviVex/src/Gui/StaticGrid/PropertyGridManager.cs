/*
 * Wraps a property-grid control, keeps it in step with an Entities model, and turns the grid's
 * events into this manager's own events. The constructor builds the grid from the model, resets
 * tags, applies help visibility and only then subscribes to the grid's events. Dispose removes
 * those subscriptions before it releases and disposes the grid. An edit made in the grid, whether
 * typed directly or returned by a plugin dialog, is mapped from the grid property id back to a
 * model parameter and raised as ParameterModified. A button click on an editor-scenario parameter
 * is forwarded as EditorScenarioRequested, and a failure during a click is forwarded as
 * ErrorCollected.
 */
using System;
using CalraVia.GalviVex.Gui.StaticGrid.PropGrid;
using CalraVia.GalviVex.Model;
using VisualHint.SmartPropertyGrid;
using CalraVia.GalviVex.StaticGrid;
using CalraVia.GalviVex.Localization;
using CalraVia.SdcComponent;
using CalraVia.GUI.Plugins.Common.Reflection;
using CalraVia.GalviVex.Managers;
using CalraVia.Core.Exceptions;
using System.Drawing.Imaging;
using CalraVia.GalviVex.Utility;
using System.Windows.Forms;
using System.Xml;
using CalraVia.GUI.Plugins.Common;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GalviVex.Events;
using CalraVia.GalviVex.StaticGrid.Builder;

namespace CalraVia.GalviVex.Gui.StaticGrid
{
	internal class PropertyGridManager : IGalviVexControl
	{
		internal event EditorScenarioRequestedEventHandler  EditorScenarioRequested;
		internal event SDCErrorCollectedEventHandler        ErrorCollected;
		internal event ParameterModifiedEventHandler        ParameterModified;
		
		#region private field

		/// <summary>
		/// Created in the constructor and owned by this manager; Dispose releases it and sets it to
		/// null.
		/// </summary>
		private PGParametersManager _pGrid;
		private Entities _modelReference;
		private PGImagesContainer _imgContainer;

		#endregion

		#region initialize

		internal PropertyGridManager(Entities modelReference, PGImagesContainer imgContainer, bool showHelp, bool applyStyle)
		{
			this._modelReference = modelReference;
			this._imgContainer = imgContainer;
			this._pGrid = new PGParametersManager(applyStyle, showHelp);
			// Handlers are attached last, so any grid events fired while the grid is built or its
			// tags are reset never reach this manager.
			PGParamsMgrBuilder.Build(_pGrid, this._modelReference);

			_pGrid.ResetTags();
			_pGrid.SetCommentVisibility(showHelp);
			this.AssignEventHandler();
		}


		private void AssignEventHandler()
		{
			_pGrid.PropertyButtonIsClicked += new PropertyButtonClicked_EventHandler(_grid_PropertyButtonClicked);
			_pGrid.PropertyChanged += new VisualHint.SmartPropertyGrid.PropertyGrid.PropertyChangedEventHandler(_grid_PropertyChanged);
			_pGrid.DisplayValuesNeeded += new DisplayValuesNeeded_EventHandler(_grid_DisplayValuesNeeded);
		}

		/// <summary>
		/// Delegates created for the same method on the same instance compare equal, so these new
		/// delegate instances remove the ones AssignEventHandler added.
		/// </summary>
		private void UnassignEventHandler()
		{
			_pGrid.PropertyButtonIsClicked -= new PropertyButtonClicked_EventHandler(_grid_PropertyButtonClicked);
			_pGrid.PropertyChanged -= new VisualHint.SmartPropertyGrid.PropertyGrid.PropertyChangedEventHandler(_grid_PropertyChanged);
			_pGrid.DisplayValuesNeeded -= new DisplayValuesNeeded_EventHandler(_grid_DisplayValuesNeeded);
		}


		internal void Dispose()
		{
			if (_pGrid != null)
			{
				// Handlers come off first, so the grid raises nothing into this manager while it
				// is being released.
				UnassignEventHandler();
				_pGrid.ReleaseInstance();
				_pGrid.Dispose();
				_pGrid = null;
			}
		}


		#endregion

		#region event handlers
		private void _grid_DisplayValuesNeeded(DisplayedValuesNeededEventArgs e)
		{
			// The grid asks for the values a property can display, and the builder supplies them
			// from the model.
			PGParamsMgrBuilder.PopulateValue(_pGrid, e, _modelReference);
		}

		private void _grid_PropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			ParameterHasBeenModified(e.PropertyEnum);
		}

		private void _grid_PropertyButtonClicked(PropertyButtonClickedEventArgs e, string parameterId)
		{
			// Any exception from looking up the parameter or handling the click is caught and
			// passed to ErrorCollected listeners, and is dropped when none are attached.
			// Parameters that are neither plugins nor editor scenarios are ignored.
			try
			{
				Parameter p = _modelReference.GetParameter(parameterId);
				// --- Plugin case ---
				if (p.Type == ModelEntityType.Plugin)
				{
					ShowPluginDialog(e, p);
				}
				// --- Editor scenarios case ---
				else if (p.Type == ModelEntityType.EditorScenari)
				{
					this.EditorScenarioRequested(p);
				}
			}
			catch (Exception ex)
			{
				if (this.ErrorCollected != null)
				{
					this.ErrorCollected(this, ex);
				}
			}
		}
		#endregion

		internal void SetVisibility(bool visible)
		{
			_pGrid.Visible = visible;
		}

		internal void Draw(string nodeId, ModelEntity selectedEntity)
		{
			// Rows for the node are drawn before images are applied to them. Focus is set last,
			// and only when an entity is selected.
			PGParamsMgrBuilder.DrawGridBasedOnSelectedNodeId(_pGrid, _modelReference, nodeId);
			PGUtil.SetPropertyImgList(_pGrid, _imgContainer, _modelReference);

			if (selectedEntity != null)
			{
				_pGrid.SetFocusOnProperty(selectedEntity.Id);
			}

		}

		internal void SetFocusOnAPropertyOfPropertyGrid(string parameterId)
		{
			this._pGrid.SetFocusOnProperty(parameterId);
		}

		internal void SetCategoryText(string catId, string value)
		{
			_pGrid.SetCategoryText(catId, value);
		}

		internal void SetPropertyFontBold(int idProperty, bool bold)
		{
			_pGrid.SetPropertyFontBold(idProperty, bold);
		}

        internal void ExecEventsByOrigin(Parameter parameter, XmlDocument projectXml)
        {
            EventsManager.ExecByOrigin(parameter.Id, Event.MaxCycle, _modelReference, projectXml);
        }

        internal void ExecAllInit(XmlDocument projectXml)
        {
            EventsManager.ExecAllInit(Event.MaxCycle, _modelReference, projectXml);
        }

		public bool GetInvokeRequired()
		{
			return _pGrid.InvokeRequired;
		}

		public Control GetControl()
		{
			return _pGrid;
		}

		/// <summary>
		/// Only an OK response copies the plugin's value into the grid property and reports it as a
		/// model change. Any other response leaves the grid untouched.
		/// </summary>
		private void ShowPluginDialog(PropertyButtonClickedEventArgs e, Parameter p)
		{
			p.Plugin.Show();
			if (p.Plugin.GetResponse() == Response.OK)
			{
				e.PropertyEnum.Property.Value.SetValue(PluginManager.GetPluginValue(p));
				ParameterHasBeenModified(e.PropertyEnum);
			}
		}

		private void ParameterHasBeenModified(PropertyEnumerator propEnum)
		{
			//Modify parameter in model structures
			int propertyID = propEnum.Property.Id;
			// Grid property ids are ints, and the grid maps their string form back to a model
			// parameter id; for example, property 12 is looked up as "12".
			string parameterID = _pGrid.GetIdParameter(propertyID.ToString());
			Parameter p = _modelReference.GetParameter(parameterID);

			// The first visible row is reset before listeners hear of the change.
			PGParamsMgrBuilder.SetFirstVisibleRow(_pGrid);

			//Notify to application that a model change has been done.

			if (this.ParameterModified != null)
				ParameterModified(p);

		}

		internal void StartWait()
		{
			// Each call sets the flag outright, so calls do not nest: a single EndWait ends any
			// number of earlier StartWait calls.
			_pGrid.UseWaitCursor = true;
		}

		internal void EndWait()
		{
			_pGrid.UseWaitCursor = false;
		}
	}
}
