using System.Collections.Generic;
using System.Linq;
using System.Text;
using CalraVia.GalviVex.Localization;

namespace CalraVia.GalviVex.Model
{
    internal class Category
    {        
        internal string NodeId { get; set; }
        /// <summary>
        /// Set if the fields category name and comment are to get from existent resources
        /// </summary>
        internal bool IsLinked { get; set; }
        /// <summary>
        /// When used as Id is the key for localizzed strings
        /// </summary>
        internal string Id { get; set; }
        /// <summary>
        /// Name of the category
        /// </summary>
        internal string Tag { get; set; }
        internal bool IsRoot { get; set; }
        /// <summary>
        /// Set if the tag has to be localized 
        /// </summary>
        internal bool LocalizeTag { get; set; }
        /// <summary>
        /// List of child categories
        /// </summary>
        internal List<Category> ChildCategories { get; set; }
        /// <summary>
        /// List of child parameters
        /// </summary>
        internal List<Parameter> ChildParameters { get; set; }
        /// <summary>
        /// Reference to the id of the father
        /// </summary>
        internal string IdFather { get; set; }
        /// <summary>
        /// Bubble text for the category
        /// </summary>
        internal string TagComm { get; set; }
        /// <summary>
        /// Indicating the order to use to define the position of the category
        /// </summary>
        internal int Order { get; set; }
        /// <summary>
        /// Indicates if the category is visible or not
        /// </summary>
        internal bool Visible { get; set; }

        internal Category()
        {
            this.IsLinked = false;
            this.Id = string.Empty;
            this.Tag = string.Empty;
            this.TagComm = string.Empty;
            this.IdFather = string.Empty;
            this.IsRoot = false;
            this.NodeId = string.Empty;
            this.Visible = true;

            this.ChildCategories = new List<Category>();
            this.ChildParameters = new List<Parameter>();
        }

        internal void AddChildCategory(Category c)
        {
            this.ChildCategories.Add(c);
        }

        internal void AddChildParameter(Parameter p)
        {
            this.ChildParameters.Add(p);
        }

        internal string GetDescription()
        {            
            return (this.IsLinked == true || this.LocalizeTag == false) ? this.Tag : Localize.GetString(this.Tag);
        }

        internal string GetComment()
        {
            return (this.LocalizeTag == false) ? this.TagComm : Localize.GetString(this.TagComm);
        }

        internal List<Parameter> GetSortedChildParameters()
        {
            var par = from p in ChildParameters orderby p.Order select p;
            return par.ToList();
        }

        internal List<Category> GetSortedChildCategories()
        {
            var cat = from c in ChildCategories orderby c.Order select c;
            return cat.ToList();
        }
    }
}
