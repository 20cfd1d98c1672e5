// Stand-in for the Grasshopper SDK's data access, data trees and GH_IO archives (only what the
// Firefly plug-in and a host call). Values are converted the way Grasshopper's own types do:
// numbers round to integers, non-zero is true, text parses invariantly.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;

namespace Grasshopper.Kernel.Data
{
    /// <summary>
    /// A path here is one integer, so branches are keyed by a single index; Grasshopper's GH_Path
    /// holds a sequence of indices, such as {0;2}.
    /// </summary>
    public struct GH_Path : IComparable<GH_Path>
    {
        public GH_Path(int index) { Index = index; }
        public int Index { get; }
        public int CompareTo(GH_Path other) => Index.CompareTo(other.Index);
        public override string ToString() => "{" + Index + "}";
    }

    public interface IGH_DataTree
    {
        IReadOnlyDictionary<int, List<object>> Branches { get; }
    }
}

namespace Grasshopper
{
    public class DataTree<T> : IGH_DataTree
    {
        private readonly SortedDictionary<int, List<object>> _branches = new SortedDictionary<int, List<object>>();

        public void Add(T data, GH_Path path)
        {
            if (!_branches.TryGetValue(path.Index, out var branch)) _branches[path.Index] = branch = new List<object>();
            branch.Add(data);
        }

        public IReadOnlyDictionary<int, List<object>> Branches => _branches;
    }
}

namespace Grasshopper.Kernel
{
    public interface IGH_DataAccess
    {
        bool GetData<T>(int index, ref T destination);
        bool GetDataList<T>(int index, List<T> list);
        bool SetData(int index, object data);
        bool SetDataList(int index, IEnumerable data);
        bool SetDataTree(int index, IGH_DataTree tree);
    }

    internal sealed class GH_DataAccess : IGH_DataAccess
    {
        private readonly GH_Component _component;
        private readonly Dictionary<int, IReadOnlyDictionary<int, List<object>>> _outputs = new Dictionary<int, IReadOnlyDictionary<int, List<object>>>();

        public GH_DataAccess(GH_Component component) => _component = component;

        public bool GetData<T>(int index, ref T destination)
        {
            var data = _component.Params.Input[index].VolatileData;
            if (data.Count == 0 || data[0] == null) return false;
            if (!TryConvert(data[0], out T value))
            {
                _component.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Data conversion failed from {data[0].GetType().Name} to {typeof(T).Name}");
                return false;
            }
            destination = value;
            return true;
        }

        public bool GetDataList<T>(int index, List<T> list)
        {
            var data = _component.Params.Input[index].VolatileData;
            foreach (var item in data)
                if (item != null && TryConvert(item, out T value)) list.Add(value);
            return data.Count > 0;
        }

        public bool SetData(int index, object data) => Set(index, new List<object> { data });

        public bool SetDataList(int index, IEnumerable data) => Set(index, data?.Cast<object>().ToList() ?? new List<object>());

        public bool SetDataTree(int index, IGH_DataTree tree)
        {
            if (index < 0 || index >= _component.Params.Output.Count) return false;
            _outputs[index] = tree.Branches;
            return true;
        }

        private bool Set(int index, List<object> values)
        {
            if (index < 0 || index >= _component.Params.Output.Count) return false;
            _outputs[index] = new Dictionary<int, List<object>> { [0] = values };
            return true;
        }

        internal void Commit()
        {
            foreach (var pair in _outputs) _component.Params.Output[pair.Key].SetVolatileBranches(pair.Value);
        }

        internal static bool TryConvert<T>(object value, out T result)
        {
            result = default;
            if (value is T same) { result = same; return true; }
            var target = typeof(T);
            var invariant = CultureInfo.InvariantCulture;
            try
            {
                object converted;
                if (target == typeof(string)) converted = Convert.ToString(value, invariant);
                else if (target == typeof(bool))
                    converted = value is string s
                        ? (bool.TryParse(s, out var b) ? b : double.Parse(s, invariant) != 0)
                        : Convert.ToDouble(value, invariant) != 0;
                else if (target == typeof(int))
                    converted = (int)Math.Round(value is string s ? double.Parse(s, invariant) : Convert.ToDouble(value, invariant), MidpointRounding.AwayFromZero);
                else if (target == typeof(double))
                    converted = value is string s ? double.Parse(s, invariant) : Convert.ToDouble(value, invariant);
                else return false;
                result = (T)converted;
                return true;
            }
            catch (Exception e) when (e is FormatException || e is InvalidCastException || e is OverflowException)
            {
                return false;
            }
        }
    }
}
