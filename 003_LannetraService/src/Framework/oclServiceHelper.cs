using System;
using System.Collections.Generic;

namespace Lannetra.Service.Framework
{
	/// <summary>
	/// Utility - contains common helpers functions.
	/// </summary>
	public static class oclServiceHelper
    {
        /// <summary>
        /// Performs a reflection operation to get the specified type's attribute of type T
        /// </summary>
        /// <typeparam name="T">The Attribute type to return</typeparam>
        /// <param name="typeWithAttributes">The type that has the attributes</param>
        /// <returns></returns>
        public static T GetAttribute<T>(Type typeWithAttributes) where T : Attribute
		{
            // Get all attributes of type T defined on the supplied type.
            var attributes = GetAttributes<T>(typeWithAttributes);

            // If collection has some entries, return first attribute defined.
            if (attributes != null)
                foreach (T iAttr in attributes)
                    return iAttr;

            // No custom attribute of type T defined.
            return null;
			} // GetAttribute


        /// <summary>
        /// Get all attributes of type T defined on typeWithAttributes.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="typeWithAttributes"></param>
        /// <returns></returns>
        public static IEnumerable<T> GetAttributes<T>(Type typeWithAttributes) where T : Attribute
		{
            // Get all attributes of type T defined on the supplied type.
            object[] attributes =
                Attribute.GetCustomAttributes(typeWithAttributes, typeof(T), false);

            // If collection has some entries, return them; otherwise nothing.
            if ((attributes != null) && (attributes.Length >= 1))
                foreach (T iAttr in attributes)
                    yield return iAttr;
			} // GetAttribute


        /// <summary>
        /// Use this helper method when the given list has entries e.g. of classes which don't implement IEqualityComparer
        /// or are enums (to be used with Linq statements, like ocList.Any(oc => oc.oItem.Equals(oItem...)
        ///
        /// The Contains method would be implemented thus: myList.Any(i => KeyComparer.Equals(i, item));
        /// </summary>
        /// <param name="ocItems"></param>
        /// <param name="oComparer"></param>
        /// <param name="oItem"></param>
        /// <returns></returns>
        public static bool Contains<T>(IEnumerable<T> ocItems, T oItem, IEqualityComparer<T> oComparer = null)
        {
            // Default the key comparer if not specified
            if (oComparer == null)
                oComparer = EqualityComparer<T>.Default;

            // Linear scan that stops at the first match. Without oComparer,
            // EqualityComparer<T>.Default is used. For a class that neither implements
            // IEquatable<T> nor overrides Equals, that compares references. A null ocItems throws
            // at the foreach.
            foreach (T oItemLoop in ocItems)
                if (oComparer.Equals(oItemLoop, oItem))
                    return true;

            // Reached for an empty sequence or when nothing matched.
            return false;

        }//Contains


	} // oclServiceHelper

}//Pmg.Service.Framework
