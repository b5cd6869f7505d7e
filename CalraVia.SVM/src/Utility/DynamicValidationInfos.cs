using System;
using System.Collections.Generic;
using System.Linq;

namespace CalraVia.SVM.Utility
{
    internal class DynamicValidationInfosComparer : IEqualityComparer<DynamicValidationInfos> 
    {
        #region IEqualityComparer<DynamicValidationInfos> Members

        public bool Equals(DynamicValidationInfos x, DynamicValidationInfos y)
        {
            return x.Value.Equals(y.Value);
        }

        public int GetHashCode(DynamicValidationInfos obj)
        {
            return base.GetHashCode();
        }

        #endregion
    }


    /// <summary>
    /// Class to manage dynamic xml values informations
    /// </summary>
    internal class DynamicValidationInfos
    {
        #region Properties

        internal string Id
        {
            get;
            set;
        }

        internal string Value
        {
            get;
            set;
        }

        #endregion

        #region Constructor

        internal DynamicValidationInfos(string id, string value)
        {
            Id = id;
            Value = value;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Function to obtain xml dynamic values informations by id.
        /// </summary>
        /// <param name="id">id to find</param>
        /// <param name="infos">all xml dynamic values informations in which do find</param>
        internal static List<DynamicValidationInfos> GetValidationInfoById(string id, List<DynamicValidationInfos> infos)
        {
            if (id == null)
                return infos;

            var res = infos.Where(ntt => id.Equals(ntt.Id));
            return res.ToList<DynamicValidationInfos>();
        }

        /// <summary>
        /// Return the xml dynamic value informations contained in infos having id equals
        /// to id passed in. If there are more than one element with the requested id,
        /// null is returned.
        /// </summary>
        /// <param name="id">The id of the element to count</param>
        /// <param name="infos">the xml values informations to check</param>
        /// <returns>Element with the passed id, null if they are more than one with
        /// the passed id.</returns>
        internal static DynamicValidationInfos GetSingleValidationInfoById(string id, List<DynamicValidationInfos> infos)
        {
            if (infos == null)
                return null;

            if (id == null)
            {
                if (infos.Count == 1)
                    return infos[0];
                return null;
            }

            var res = infos.Where(ntt => id.Equals(ntt.Id));

            List<DynamicValidationInfos> lst = res.ToList<DynamicValidationInfos>();            
            
            if (lst == null || lst.Count != 1)
                return null;
            return lst[0];
        }

        /// <summary>
        /// Method used to compare dynamic xml values informations list.
        /// A new list with dynamic xml values informations which are presents 
        /// or not in the reference list are returned.
        /// </summary>
        internal static List<DynamicValidationInfos> CompareList(List<DynamicValidationInfos> reference, List<DynamicValidationInfos> values, bool except)
        {
            List<DynamicValidationInfos> exceptList;
            DynamicValidationInfosComparer comparer = new DynamicValidationInfosComparer();

            if (except)
            {
                var res = values.Except(reference, comparer);
                exceptList = res.ToList<DynamicValidationInfos>();
            }
            else
            {
                var res = values.Intersect(reference, comparer);
                exceptList = res.ToList<DynamicValidationInfos>();
            }

            return exceptList;
        }

        #endregion
    }
}
