using System;

namespace CalraVia.SVM.Utility
{
    /// <summary>
    /// Additional information for localization information.
    /// </summary>
    public class AdditionalInfo
    {
        /// <summary>
        /// Data source element name.
        /// </summary>
        public string ElementName { get; set; }

        /// <summary>
        /// Type.
        /// </summary>
        private AdditionalInfoType _type;
        /// <summary>
        /// Data source element name.
        /// </summary>
        public AdditionalInfoType InfoType
        {
            get
            {
                return this._type;
            }
            set
            {
                _type = value;
            }
        }


        /// <summary>
        /// Gets type of additional info form string.
        /// </summary>
        /// <param name="infoType">Additional info type string.</param>
        /// <returns>Additional info type.</returns>
        public static AdditionalInfoType TypeParser(string infoType)
        {
          
            switch (infoType.ToLower())
            {
                case "item":
                    return AdditionalInfoType.Item;           
            }
            return AdditionalInfoType.Undefined;
        }
    }

    /// <summary>
    /// Describes additional infor type. 
    /// </summary>
    public enum AdditionalInfoType
    {
        /// <summary>
        /// Undefined,
        /// </summary>
        Undefined,
        /// <summary>
        /// Item.
        /// </summary>
        Item,
    }
}
