/*
 * Keeps a subassembly's parameters in one list, with a reference back to the owning subassembly,
 * and supports lookup and removal by name, by name and type, or by instance. Items is what XML
 * serialization reads and writes: reading gives a copy, and assigning replaces the whole list with
 * the incoming items sorted. ExternalParameters is the concrete list; it reports itself as not
 * internal and shows its item count in its display name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections.Concurrent;
using System.Xml.Serialization;

using MideLia;
using fastJSON;

using BelviRen.Properties;

namespace BelviRen.Parameters
{
    [Serializable]
    public abstract class ParameterList: TaggedItemBase
    {
        private Subassembly ParentSubassemblyField = null;

        private List<ParameterBase> ItemsField = new List<ParameterBase>();
        public void SetParentSubassembly(Subassembly ParentSubassembly)
        {
            this.ParentSubassemblyField = ParentSubassembly;
        }
        public Subassembly GetParentSubassembly()
        {
            return this.ParentSubassemblyField;
        }

        public int ItemCount
        {
            get
            {
                if (this.ItemsField != null)
                {
                    return this.ItemsField.Count;
                }
                return 0;
            }
        }


        [XmlElement(typeof(MultiTargetParameter))]
        [XmlElement(typeof(AutoMultiTargetParameter))]
        [XmlElement(typeof(InputParameter))]
        [XmlElement(typeof(OutputParameter))]
        [XmlElement(typeof(TargetParameter))]
        [XmlElement(typeof(AutoTargetParameter))]
        public ParameterBase[] Items
        {
            // Returns a fresh array, so edits to it do not change the list; GetItemsSource gives
            // the live list.
            get
            {
                return this.ItemsField.ToArray();
            }
            set
            {
                // Clearing comes first, so assigning null or an empty array leaves the list empty.
                this.ItemsField.Clear();
                if (value != null && value.Count() > 0)
                {
                    List<ParameterBase> tmp = value.ToList();
                    //Sort by optional SortData
                    tmp.Sort();
                    this.ItemsField.AddRange(tmp);
                }
            }
        }
        public List<ParameterBase> GetItemsSource()
        {
            return this.ItemsField;
        }

        public void AddParameter(ParameterBase param)
        {
            // Contains uses equality, not names, so two different parameters with the same name
            // can both be added.
            if(!this.ItemsField.Contains(param))
            {
                this.ItemsField.Add(param);
            }
        }


        public bool IsInternalParamsCollection()
        {
            return IsInternalParamsCollectionImplement();
        }

        protected abstract bool IsInternalParamsCollectionImplement();



        public ParameterBase GetParameter(string name)
        {
            ParameterBase retval = null;
            // Both names are lowered with the invariant culture, so "Width" matches "WIDTH"; a
            // null name makes the search throw.
            ParameterBase param = this.ItemsField.AsParallel().FirstOrDefault(
                item =>
                    item.Name.ToLowerInvariant() == name.ToLowerInvariant() );
            retval = param;
            return retval;
        }
        public ParameterBase GetParameter(string name, SaParamTypeEnum ParamType)
        {
            ParameterBase param = this.ItemsField.AsParallel().FirstOrDefault(
                item =>
                    item.Name.ToLowerInvariant() == name.ToLowerInvariant() && item.ParamType == ParamType);
            return param;
        }

        public List<ParameterBase> GetParameters(SaParamTypeEnum ParamType)
        {
            var result = ItemsField.AsParallel().Where(item => item.ParamType == ParamType);
            return result.ToList();
        }



        public void RemoveParameter(string name)
        {
            // Removes only the single entry the lookup found, even if several share the name.
            ParameterBase param = this.GetParameter(name);
            if (param != null)
            {
                this.ItemsField.Remove(param);
            }
        }

        public void RemoveParameter(string name, SaParamTypeEnum ParamType)
        {
            ParameterBase param = this.GetParameter(name,ParamType);
            if (param != null)
            {
                this.ItemsField.Remove(param);
            }
        }
        public void RemoveParameter(ParameterBase param)
        {
            if(param != null)
            {
                if(this.ItemsField.Contains(param))
                {
                    this.ItemsField.Remove(param);
                }
            }
        }
    }


    [Serializable]
    public class ExternalParameters : ParameterList
    {
        protected override bool IsInternalParamsCollectionImplement()
        {
            return false;
        }
        protected override string GetDisplayName()
        {
            // Gives the resource text with the count appended, e.g. "(3)" for three parameters;
            // Items builds an array copy just to count it.
            return string.Format(Resources.SubassemblyParameters + " ({0})", this.Items.Count().ToString());
        }
    }
}
