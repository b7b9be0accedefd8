using System;
using System.Xml.Serialization;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Description of a work that should be repeatedly executed in specified interval.
    /// </summary>
    [Serializable]
    public sealed class PollingDescription : IEquatable<PollingDescription>
    {
        /// <summary>
        /// A description with no identifier, entities or data.
        /// </summary>
        public static readonly PollingDescription Empty = new PollingDescription();

        /// <summary>
        /// Gets or sets the description identifier.
        /// </summary>
        /// <value>The description identifier.</value>
        public string DescriptionID { get; set; }

        /// <summary>
        /// Gets or sets the entities that will be polled.
        /// </summary>
        /// <value>The entities that will be polled.</value>
        public int[] Entities { get; set; }

        /// <summary>
        /// Gets or sets the data context.
        /// </summary>
        /// <value>The data context.</value>
        public DataContext Data { get; set; }

        /// <summary>
        /// Enable of custom debug log for poll process
        /// </summary>
        public bool IsCustomDebugLogEnabled { get; set; }

        /// <summary>
        /// Delegates to the typed overload; a non-PollingDescription argument becomes null and
        /// compares unequal.
        /// </summary>
        public override bool Equals(object obj)
        {
            return Equals(obj as PollingDescription);
        }

        /// <summary>
        /// Hashes the identifier, the entities in order and the data, the values Equals compares.
        /// </summary>
        public override int GetHashCode()
        {
            int hash = DescriptionID?.GetHashCode() ?? 0;
            foreach (var entity in Entities ?? new int[0])
                hash = hash * 31 + entity;
            return hash * 31 + (Data?.GetHashCode() ?? 0);
        }

        /// <summary>
        /// IsCustomDebugLogEnabled is not compared, so descriptions differing only in that flag are
        /// equal.
        /// </summary>
        public bool Equals(PollingDescription x)
        {
            if (x == null)
                return false;

            if (!string.Equals(DescriptionID, x.DescriptionID))
                return false;

            // Null and an empty array are not equal here; two nulls are equal.
            if (Entities == null || x.Entities == null)
            {
                if (Entities != x.Entities)
                    return false;
            }
            else
            {
                if (Entities.Length != x.Entities.Length)
                    return false;

                // Element order matters: {1,2} and {2,1} are different descriptions.
                for (int i = 0; i < Entities.Length; i++)
                {
                    if (Entities[i] != x.Entities[i])
                        return false;
                }
            }

            if (!DataContext.Equals(Data, x.Data))
                return false;

            return true;
        }

        /// <summary>
        /// Two nulls are equal; null and a non-null instance are not.
        /// </summary>
        public static bool Equals(PollingDescription x, PollingDescription y)
        {
            if (x != null)
                return x.Equals(y);

            if (y == null)
                return true;

            return false;
        }

        public override string ToString()
        {
            // Null Entities prints as an empty list, e.g. "d1/:ctx" versus "d1/3,7:ctx".
            return string.Format("{0}/{1}:{2}", DescriptionID, string.Join(",", Entities ?? new int[0]), Data);
        }
    }
}
