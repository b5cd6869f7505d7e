using System.Collections;
using System;
using System.Collections.Generic;
using System.Linq;
using CalraVia.Core;
using CalraVia.Core.Exceptions;
using CalraVia.Core.SDCCore;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Utility;

namespace CalraVia.GalviVex.Model
{
	/// <summary>
	/// This class holds all entity (nodes, parameters, dynamic grid) information of the current project file configuration
	/// </summary>
	internal class Entities
	{
		private Hashtable hCategory = new Hashtable();
		private Hashtable hParameter = new Hashtable();
		private Hashtable hLeafParameters = new Hashtable();
		private Hashtable hParamterLinkedToComputedParamters = new Hashtable();
		private Hashtable hLeafNodeIds = new Hashtable();
		private Hashtable hLeafParametersDescription = new Hashtable();
		private Hashtable hNodes = new Hashtable();

		private List<string> _localizationStrings;
		private List<Parameter> _computedParameters;
		private List<Parameter> _linkedParameters;
		private List<Event> eventsList = new List<Event>();
		
		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="localizationStrings"> the list of localization strings to be used by the model </param>
		internal Entities(List<string> localizationStrings)
		{
			_localizationStrings = localizationStrings;
		}

		internal void Clear()
		{
			ClearDynamicNodes();
		}

		private void ClearDynamicNodes()
		{
			this.GetAllDynamicNodes().ForEach(node =>
			{
				node.DynamicEntities = new List<GridEntity>();
				node.TabPages = new List<PMTabPage>();
			});
		}

		#region ACCESSORS

		internal List<string> LocalizationStrings
		{
			get { return _localizationStrings; }
			set { _localizationStrings = value; }
		}

		internal Hashtable HLeafParametersDescription
		{
			get { return hLeafParametersDescription; }
		}

		internal Hashtable HLeafNodeIds
		{
			get { return hLeafNodeIds; }
		}

		#endregion ACCESSORS

		/// <returns> a list of all dynamic entities present in the project configuration</returns>
		internal List<GridEntity> GetAllDynamicEntities()
		{
			List<GridEntity> retList = new List<GridEntity>();
			List<DynamicNode> nodesList = this.GetAllDynamicNodes();
			foreach (DynamicNode node in  nodesList)
			{
				retList.AddRange(node.DynamicEntities);
			}
			return retList;
		

		}

		/// <returns> a list of all the nodes created in the configuration file </returns>
		internal List<DynamicNode> GetAllDynamicNodes()
		{
			List<DynamicNode> dynamicNodes = new List<DynamicNode>();
			IEnumerator nodesList = hNodes.Values.GetEnumerator();

			while (nodesList.MoveNext())
			{
				if (nodesList.Current is DynamicNode)
				{
					dynamicNodes.Add(nodesList.Current as DynamicNode);
				}
			}
			return dynamicNodes;
		}

		/// <summary>
		///  This method controls the modelEntity status, taking into account which new severity has to be set
		/// </summary>
		/// <param name="actualStatus"> actual status of the model entity </param>
		/// <param name="statusToBeSet"> new status to be set </param>
		/// <returns> the status that has to be set on the model entity</returns>
		internal static EntityStatus GetModelEntityStatus(EntityStatus actualStatus, EntityStatus statusToBeSet)
		{
			if (actualStatus == EntityStatus.Error)
			{
				return actualStatus;
			}

			if((actualStatus == EntityStatus.Warning)&&(statusToBeSet == EntityStatus.Ok))
			{
				return actualStatus;
			}

			return statusToBeSet;
		}

		/// <returns> the dynamic entities with the specified ID </returns>
		internal List<GridEntity> GetDynamicEntitiesById(int id)
		{
			var retList=GetAllDynamicEntities().Where(ntt => ntt.Id == id);
			return retList.ToList();
		}

		/// <param name="entityId"> the id of the entity</param>
		/// <returns> the dynamic entities with the specified ID </returns>
		internal List<GridEntity> GetDynamicEntities(string entityId)
		{
			var retList=GetAllDynamicNodes().Where(ntt => ntt.EntityModel.Id.Equals(entityId));
			return retList.ToList()[0].DynamicEntities;
		}

		/// <param name="id">the id of the required leaf</param>
		/// <param name="leaf">the leaf of the required dynamic grid</param>
		/// <returns> the dynamic Grid Cell Entity  with the specified ID and leaf</returns>
		internal GridCellEntity GetDynamicEntityColumnByLeafAndEntityId(int id, string leaf)
		{
			List<GridEntity> entityList = GetDynamicEntitiesById(id);
			foreach (GridEntity ent in entityList)
			{
				foreach (GridCellEntity grEnt in ent.Entities)
				{

					if (grEnt.Leaf.Equals(leaf))
						return grEnt;
				}
			}

			return null;
		}
		
		#region BUILD ENTITIES

		/// <returns> a list containing all categories configured in the configuration file </returns>
		internal List<Category> GetAllCategories()
		{
			List<Category> categories = new List<Category>();

			IEnumerator categoriesEnumerator = hCategory.Values.GetEnumerator();

			while (categoriesEnumerator.MoveNext())
			{
				categories.Add((Category)categoriesEnumerator.Current);
			}

			return categories;
		}

		/// <returns> the category with the specified ID </returns>
		internal Category GetCategory(string id)
		{
			if (hCategory.ContainsKey(id))
			{
				return (Category)hCategory[id];
			}
			return null;
		}

		/// <returns> the Parameter with the specified ID </returns>
		internal Parameter GetParameter(string id)
		{
			if (hParameter.ContainsKey(id))
			{
				return ((Parameter)hParameter[id]);
			}
			return null;
		}

		/// <returns> all configuration file parameters evaluated as computed </returns>
		internal List<Parameter> GetComputedParameters() 
		{
			if(_computedParameters == null)
			{
				_computedParameters = new List<Parameter>();

				foreach (DictionaryEntry de in hParameter)
				{
					Parameter tapm = de.Value as Parameter;

					if (tapm.IsComputed)
					{
						_computedParameters.Add(tapm);
					}
				}

				//ordering the list by Order
				var sorted = _computedParameters.OrderBy(s => s.Order);
				_computedParameters = sorted.ToList();
			}
			return _computedParameters;
		}

		/// <param name="leaf"> the leaf to look for</param>
		/// <returns> all parameters with the specified leaf </returns>
		internal List<Parameter> GetLeafParameters(string leaf)
		{
			if (hLeafParameters.Contains(leaf))
			{
				return (List<Parameter>)hLeafParameters[leaf];
			}

			return new List<Parameter>();
		}

		/// <returns> a list of all the leaf in the configuration file </returns>
		internal List<string> GetAllLeaf()
		{
			List<string> leafList = new List<string>();
			IEnumerator leafList_Keys = hLeafParameters.Keys.GetEnumerator();

			while (leafList_Keys.MoveNext())
			{
				leafList.Add((string)leafList_Keys.Current);
			}

			return leafList;
		}

		/// <returns> a list of all parameters linked to a different node</returns>
		internal List<Parameter> GetAllLinkedParamters()
		{
			if (_linkedParameters == null)
			{
				_linkedParameters = new List<Parameter>();

				foreach (DictionaryEntry de in hParameter)
				{
					Parameter p = de.Value as Parameter;

					if (!String.IsNullOrEmpty(p.LinkedNodeId))
					{
						_linkedParameters.Add(p);
					}
				}
			}
			return _linkedParameters;
		}

		/// <param name="parameterId"> id of the parameter</param>
		/// <returns> the id of the node containing the parameter with the specified id </returns>
		internal string GetNodeIdByParameterId(string parameterId)
		{
			Parameter parameter = GetParameter(parameterId);
			return GetNodeIdByCategoryId(parameter.IdCat);
		}

		/// <param name="categoryId"> id of the category</param>
		/// <returns> the id of the node containing the category with the specified id</returns>
		internal string GetNodeIdByCategoryId(string categoryId)
		{
			Category cat = GetCategory(categoryId);
			return cat.NodeId;
		}

		/// <param name="nodeId">id of the node</param>
		/// <returns>all root categories in the selected node</returns>
		internal List<Category> GetRootCategoriesByNodeId(string nodeId)
		{
			var retList = GetAllCategories().Where(cat => cat.NodeId.Equals(nodeId) && cat.IsRoot).OrderBy(cat => cat.Order);
			return retList.ToList();

		}
		/// <param name="nodeId">id of the node</param>
		/// <returns> the dynamic node with the specified id</returns>
		internal DynamicNode GetDynamicNode(string nodeId)
		{
			if (hNodes.ContainsKey(nodeId) && hNodes[nodeId] is DynamicNode)
			{
				return hNodes[nodeId] as DynamicNode;
			}

			return null;
		}

		/// <param name="nodeId">id of the node</param>
		/// <returns>the node (both static and dynamic) with the specified id</returns>
		internal Node GetNode(string nodeId)
		{
			if (hNodes.ContainsKey(nodeId))
			{
				return (Node)hNodes[nodeId];
			}

			return null;
		}

		/// <returns> a list of all configuration parameters</returns>
		internal List<Parameter> GetAllParameters()
		{
			List<Parameter> parameterList = new List<Parameter>();

			IEnumerator parametersList = hParameter.Values.GetEnumerator();

			while (parametersList.MoveNext())
			{
				parameterList.Add((Parameter)parametersList.Current);
			}

			return parameterList;
		}

		/// <returns>a list of all configuration dynamic entity column</returns>
		internal List<GridCellEntity> GetAllDynamicEntityColumn()
		{
			List<GridCellEntity> retLIst = new List<GridCellEntity>();
			GetAllDynamicNodes().ForEach(dnode =>
			{
				foreach (GridEntity ent in dnode.DynamicEntities)
				{
					retLIst.AddRange(ent.Entities);
				}
			});
			return retLIst;
		}

		/// <summary>
		/// Includes dynamic and not dynamic entities
		/// </summary>
		/// <returns>Returns all Entities (parameter and entity) in the project configuration</returns>
		internal List<ModelEntity> GetAllModelEntities()
		{
			List<ModelEntity> retList = new List<ModelEntity>();
			foreach (ModelEntity ntt in GetAllParameters())
				retList.Add(ntt);

			foreach (ModelEntity ntt in GetAllDynamicEntityColumn())
				retList.Add(ntt);

			return retList;
		}

		/// <param name="type">Type of required entities</param>
		/// <returns>Returns all entityes with the specified type</returns>
		internal List<ModelEntity> GetEntities(ModelEntityType type)
		{
			var retList=GetAllParameters().Where(ntt=>ntt.Type == type).Select(ntt=>ntt as ModelEntity);
			var list2=GetAllDynamicEntityColumn().Where(ntt=>ntt.Type == type).Select(ntt=>ntt  as ModelEntity);

			return retList.Concat(list2).ToList();
		}
		
		#endregion BUILD ENTITIES

		/// <summary>
		/// Loads current project validity checking if every  ModelEntity has an assigned formal validity with the specified id
		/// </summary>
		/// <param name="id">ID of the current value found in exml</param>
		/// <returns>Returns the current BTParameterManager project validity</returns>
		internal ProjectValidity GetAllFormalErrors(int id)
		{
			ProjectValidity prjVal = new ProjectValidity(id);

			var entityList=GetAllModelEntities().Where(ent => ent.FormalValidity != null);
			foreach (var ent in entityList)	
			
			{
				prjVal.Add(ent.FormalValidity);
			}

			return prjVal;
		}

		/// <param name="leaf"> the leaf to be checked </param>
		/// <returns> all the node ids that share the same leaf </returns>
		internal List<string> GetNodeIdListFromLeaf(string leaf)
		{
			List<string> nodeIds = new List<string>();
			if (hLeafNodeIds.Contains(leaf))
			{
				nodeIds = hLeafNodeIds[leaf] as List<string>;
			}

			return nodeIds;
		}

		/// <param name="leaf"> the leaf to be checked</param>
		/// <returns> the first node id that shares the same leaf</returns>
		internal string GetFirstNodeIdFromLeaf(string leaf)
		{
			List<string> nodeIds = GetNodeIdListFromLeaf(leaf);

			if (nodeIds.Count == 0)
			{
				return null;
			}

			return nodeIds[0];
		}

		/// <summary>
		/// Returns the Parameter containing the EditorScenari information
		/// </summary>
		/// <returns>Returns the parameter with type ModelEntityType.EditorScenari</returns>
		internal Parameter GetEditorScenarioParameter()
		{
			var retList=GetAllParameters().Where(par => par.Type == ModelEntityType.EditorScenari);
			var list = retList.ToList();

			if (list == null)
			{
				return null;
			}

			return (list.Count == 0) ? null : list[0];
		}

		internal void UpdateEditorScenarioParameterValue(string value)
		{
			var actualParameter = GetEditorScenarioParameter();
			if(actualParameter==null)
			{
				return;
			}

			actualParameter.SetEditorScenarioValue(value);
		}
	  
		/// <summary>
		/// Set entities status with the specified values
		/// </summary>
		/// <param name="status">The status to set</param>
		internal void SetEntitiesStatus(EntityStatus status)
		{
			GetAllModelEntities().ForEach(p => { p.ParameterStatus = status; });
		}

		/// <summary>
		/// Reset all statues for all Entities
		/// </summary>
		internal void ResetEntitiesStatus()
		{
			SetEntitiesStatus(EntityStatus.Ok);
		}

		/// <summary>
		/// Reset modified valued for all entities
		/// </summary>
		internal void ResetModifiedValues()
		{
			GetAllParameters().ForEach(p => { p.Modified = false; });
		}

		#region LOAD
		/// <summary>
		/// Add node to hNodes
		/// </summary>
		/// <param name="id">The ID of the node to add</param>
		/// <param name="node">The node to add</param>
		/// <returns>Returns true if the node was added successfully</returns>
		internal bool AddNode(string id, Node node)
		{
			if (hNodes.ContainsKey(id))
				return false;

			hNodes.Add(id, node);
			return true;
		}

		/// <summary>
		/// Add category to hCategory
		/// </summary>
		/// <param name="id">The ID of the section to add</param>
		/// <param name="c">The category to add</param>
		/// <returns>Returns true if the node was added successfully</returns>
		internal bool AddCategory(string id, Category c)
		{
			if (hCategory.ContainsKey(id))
				return false;

			hCategory.Add(id, c);
			return true;
		}

		/// <summary>
		/// Add event to eventsList
		/// </summary>
		/// <param name="e">The event to add</param>
		internal void AddEvent(Event e)
		{
			if (eventsList.Contains(e))
				return;

			eventsList.Add(e);
		}

		/// <summary>
		/// Add parameter to hParameter
		/// </summary>
		/// <param name="id">The id of the parameter to add</param>
		/// <param name="p">The parameter to add</param>
		/// <returns>Returns true if the parameter was added successfully</returns>
		internal bool AddParameter(string id, Parameter p)
		{
			if (hParameter.ContainsKey(id))
				return false;

			hParameter.Add(id, p);
			return true;
		}
		
		/// <summary>
		/// Add leaf associated to the parameter inside the select node
		/// </summary>
		/// <param name="leaf">The leaf of the parameter to add</param>
		/// <param name="p">The parameter associated with the leaf</param>
		/// <returns>Returns true if the leaf/parameter was added successfully</returns>
		internal bool AddLeafParameter(string leaf, Parameter p)
		{
			if (!hLeafParameters.ContainsKey(leaf))
				hLeafParameters.Add(leaf, new List<Parameter>());

			if (((List<Parameter>)hLeafParameters[leaf]).Contains(p))
				return false;

			((List<Parameter>)hLeafParameters[leaf]).Add(p);
			return true;
		}

		/// <param name="values">Values to update configuration parameters</param>
		/// <param name="selectedNode">The actual open node</param>
		/// <returns>Returns true if the selected node has any changed value</returns>
		internal bool ParameterValuesUpdate(Hashtable values, string selectedNode)
		{
			if (values == null)
				return false;

			bool needRedraw = false;

			foreach (DictionaryEntry de in values)
			{
				Parameter p = GetParameter((string)de.Key);

				if (p != null)
				{
					if (GetNodeIdByParameterId(p.Id).Equals(selectedNode))
						needRedraw = true;

					p.Visible = (de.Value != null);

					if (p.Visible)
					{
						if (!p.Value.Equals(de.Value.ToString()) && !p.Value.Equals(Localize.GetString("GalviVex.ValueNotSet")))
						{
							p.Modified = true;
						}
						p.Value = de.Value.ToString();
					}
				}
			}

			return needRedraw;
		}

		/// <summary>
		/// Add parameter to the list of parameters redecorated by a  computed band
		/// only if it linked to a computed entity
		/// </summary>
		/// <param name="p">The parameter to add to the list</param>
		internal void AddParameterLinkedToComputedField(Parameter p)
		{
			foreach (string id in p.ComputedInfo.Parameters)
			{
				Parameter toAdd = GetParameter(id);

				if (toAdd == null)
				{
					throw new BTException(string.Format(Localize.GetString("err.ComputedParameterNotPresent"), p.Id, id));
				}

				if (!hParamterLinkedToComputedParamters.ContainsKey(toAdd.Id))
				{
					hParamterLinkedToComputedParamters.Add(toAdd.Id, toAdd);
				}

			}
		}

		/// <summary>
		/// Order configuration events by priority
		/// </summary>
		internal void OrderEventsByPriority()
		{
			eventsList = eventsList.OrderBy(e => e.Priority).ToList();
		}

		/// <summary>
		/// Recover All Events to be executed in framework mode 
		/// </summary>
		/// <returns>Returns all events that has to be run in framework mode</returns>
		internal List<Event> GetEventsToRunOnInit()
		{
			var eventList=eventsList.Where(ev => ev.RunOnInit()).OrderBy(ev=>ev.Priority);
			return eventList.ToList();
			
		}
		
		/// <summary>
		/// Get the list of events by origin ID
		/// </summary>
		/// <param name="origin">origin of the event</param>
		/// <returns>Returns all the evantes with specified origin</returns>
		internal List<Event> GetEventsByOrigin(string origin)
		{
			var eventList=eventsList.Where(ev => ev.Origin.Equals(origin)).OrderBy(ev=>ev.Priority);
			return eventList.ToList();
		}

		/// <summary>
		/// Get the list of events by origin ID and origin key
		/// </summary>
		/// <param name="originEntityId">origin of the event</param>
		/// <param name="originKey">ID of the leaf of the cell that originates the event</param>
		/// <returns>Returns all the evantes with specified of the entity with the specified origin leaf</returns>
		internal List<Event> GetEventsByOrigin(string originEntityId, string originKey)
		{
			var eventList = eventsList.Where(ev => (!String.IsNullOrEmpty(ev.EntityID) && ev.EntityID.Equals(originEntityId) && ev.Origin.Equals(originKey))).OrderBy(ev => ev.Priority);
			return eventList.ToList();
		}

		/// <summary>
		/// Fill the Hashtable containing leaf and all Nodeid where the leaf is present
		/// </summary>
		internal void FillLeafNodeIdHT()
		{
			List<string> nodeIds = new List<string>();
			foreach (DictionaryEntry entry in hLeafParameters)
			{
				nodeIds = new List<string>();
				foreach (Parameter item in entry.Value as List<Parameter>)
				{
					nodeIds.Add(GetNodeIdByParameterId(item.Id));
				}
				hLeafNodeIds.Add(entry.Key, nodeIds);
			}

			GetAllDynamicNodes().ForEach(theNode =>
			{
				nodeIds = new List<string>();
				nodeIds.Add(theNode.NodeId);
				hLeafNodeIds.Add(theNode.DataSource, nodeIds);

				foreach (GridCellEntityModel ent in theNode.EntityModel.ColumnList)
				{
					hLeafNodeIds.Add(ent.Leaf, nodeIds);
				}
			});
		}

		/// <summary>
		/// Fill the Hashtable containing leaf and all description of parameters that shares the same leaf
		/// </summary>
		internal void FillLeafParametersDescriptionHT()
		{
			if (hLeafParametersDescription != null)
			{
				hLeafParametersDescription.Clear();
				hLeafParametersDescription = null;
			}

			hLeafParametersDescription = new Hashtable();

			List<string> descriptions = new List<string>();

			foreach (DictionaryEntry entry in hLeafParameters)
			{
				descriptions = new List<string>();
				foreach (Parameter item in entry.Value as List<Parameter>)
				{
					descriptions.Add(item.GetDescription());
				}
				hLeafParametersDescription.Add(entry.Key, descriptions);
			}

			GetAllDynamicNodes().ForEach(theNode =>
			{
				descriptions = new List<string>();
				descriptions.Add(theNode.EntityModel.GetDescription());
				hLeafParametersDescription.Add(theNode.EntityModel.DataSource, descriptions);

				foreach (GridCellEntityModel ent in theNode.EntityModel.ColumnList)
				{
					descriptions = new List<string>();
					descriptions.Add(ent.GetDescription());
					hLeafParametersDescription.Add(ent.Leaf, descriptions);
				}
			});
		}


		#endregion LOAD

		#region CE

		/// <summary>
		/// Method to call when the change language event is raised. It computes all checks and view updates of the currently open entities
		/// </summary>
		internal void ChangeLanguage()
		{
			this.GetAllModelEntities().ForEach(modelEntity => modelEntity.ChangeLanguage());
			ValidatorManager.DoFormalChecks(this);
			this.GetAllDynamicNodes().ForEach(node => node.EntityModel.ChangeLanguage());
		}

		/// <param name="item">The validity item</param>
		internal void SetLinkedEntitiesStatus(ValidityItem item)
		{
			string leaf = item.Leaf;

			if (leaf == null)
				return;

			EntityStatus res = GalviVexUtility.ConvertSeverityToEntityStatus(item.Severity);

			List<Parameter> entities = GetLeafParameters(leaf);

			if (entities.Count > 0)
			{
				//Parameter Found
				foreach (Parameter ntt in entities)
				{
					ntt.ParameterStatus = GetModelEntityStatus(ntt.ParameterStatus, res);
				}
			}
			else
			{
				//Grid Found
				int dynamicEntitylist = -1;
				if (item.ItemId != null && Int32.TryParse(item.ItemId, out dynamicEntitylist))
				{
					GridCellEntity entColumn = GetDynamicEntityColumnByLeafAndEntityId(dynamicEntitylist, leaf);
					if (entColumn != null)
					{
						entColumn.ParameterStatus = GetModelEntityStatus(entColumn.ParameterStatus, res);
					}
				}
			}
		}

		/// <summary>
		/// Hide or display the passed in GSEs
		/// </summary>
		/// <param name="nodes">List of status to be set</param>
		/// <param name="selectedNode">GUI selected node</param>
		/// <returns>Returns true if the selected node requires redraw for visibility updated</returns>
		internal bool UpdateEntityVisibility(List<GUIItemStatus> nodes, string selectedNode)
		{
			bool needRedraw = false;

			nodes.ForEach(node =>
			{
				Category tapp = GetCategory(node.ID);

				if (tapp != null && tapp.Visible != node.IsVisible)
				{
					if (tapp.NodeId.Equals(selectedNode))
						needRedraw = true;
					tapp.Visible = node.IsVisible;
				}

				Parameter tapm = GetParameter(node.ID);

				if (tapm != null && tapm.Visible != node.IsVisible)
				{
					if (GetCategory(tapm.IdCat).NodeId.Equals(selectedNode))
						needRedraw = true;
					tapm.Visible = node.IsVisible;
				}
			});

			return needRedraw;
		}
		#endregion CE

		#region DISPOSE

		/// <summary>
		/// Disposer
		/// </summary>
		internal void Dispose()
		{
			if (_localizationStrings != null)
			{
				_localizationStrings.Clear();
				_localizationStrings = null;
			}

			if (_computedParameters != null)
			{
				_computedParameters.Clear();
				_computedParameters = null;
			}

			if(eventsList!=null)
			{
				eventsList.Clear();
				eventsList = null;
			}
			
			hCategory.Clear();
			hNodes.Clear();
			hLeafNodeIds.Clear();
			hLeafParameters.Clear();
			hParameter.Clear();
			hParamterLinkedToComputedParamters.Clear();

			hCategory = null;
			hNodes = null;
			hLeafNodeIds = null;
			hLeafParameters = null;
			hParameter = null;
			hParamterLinkedToComputedParamters = null;
		}

		#endregion DISPOSE
	}
}
