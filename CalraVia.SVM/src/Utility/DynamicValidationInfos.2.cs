using System.Collections.Generic;

namespace CalraVia.SVM.Utility
{
    /// <summary>
    /// Informations for specified item.
    /// </summary>
    public class DynamicValidationInfos
    {
        /// <summary>
        /// Item identifier value.
        /// </summary>
        public string Id { get; set; }
        /// <summary>
        /// Item value.
        /// </summary>
        public string Value { get; set; }

        /// <summary>
        /// Gets validation info by identifier from list.
        /// </summary>
        /// <param name="id">Id to search.</param>
        /// <param name="list">List vailidation items.</param>
        /// <returns>Finded item.</returns>
        public static DynamicValidationInfos GetSingleValidationInfoById(string id, IEnumerable<DynamicValidationInfos> list)
        {
            DynamicValidationInfos result = null;

            foreach (DynamicValidationInfos info in list)
            {
                if (info.Id == id)
                    return info;
            }


            return result;
        }

    }
}
