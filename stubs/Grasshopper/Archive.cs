// Stand-in for GH_IO's archive chunks: named, optionally indexed values and child chunks kept in
// memory, which is what the Firefly plug-in's Write/Read overrides and a host's save/load need.
using System.Collections.Generic;

namespace GH_IO.Serialization
{
    public interface GH_IWriter
    {
        void SetBoolean(string name, bool value);
        void SetBoolean(string name, int index, bool value);
        void SetString(string name, string value);
        void SetString(string name, int index, string value);
        GH_IWriter CreateChunk(string name, int index);
    }

    public interface GH_IReader
    {
        bool TryGetBoolean(string name, ref bool value);
        bool TryGetBoolean(string name, int index, ref bool value);
        bool GetBoolean(string name);
        bool TryGetString(string name, ref string value);
        GH_IReader FindChunk(string name, int index);
    }

    public class GH_LooseChunk : GH_IWriter, GH_IReader
    {
        private readonly Dictionary<string, object> _items = new Dictionary<string, object>();
        private readonly Dictionary<string, GH_LooseChunk> _chunks = new Dictionary<string, GH_LooseChunk>();

        public GH_LooseChunk(string name) => Name = name;
        public string Name { get; }
        public int ItemCount => _items.Count;

        private static string Key(string name, int index) => name + "[" + index + "]";

        public void SetBoolean(string name, bool value) => _items[name] = value;
        public void SetBoolean(string name, int index, bool value) => _items[Key(name, index)] = value;
        public void SetString(string name, string value) => _items[name] = value;
        public void SetString(string name, int index, string value) => _items[Key(name, index)] = value;

        public GH_IWriter CreateChunk(string name, int index) => _chunks[Key(name, index)] = new GH_LooseChunk(name);
        public GH_IReader FindChunk(string name, int index) => _chunks.TryGetValue(Key(name, index), out var chunk) ? chunk : null;

        public bool TryGetBoolean(string name, ref bool value) => TryGet(name, ref value);
        public bool TryGetBoolean(string name, int index, ref bool value) => TryGet(Key(name, index), ref value);
        public bool TryGetString(string name, ref string value) => TryGet(name, ref value);

        /// <summary>A missing item is an error, as in GH_IO.</summary>
        public bool GetBoolean(string name) =>
            _items.TryGetValue(name, out var v) && v is bool b ? b : throw new KeyNotFoundException("Item not found: " + name);

        private bool TryGet<T>(string key, ref T value)
        {
            if (!_items.TryGetValue(key, out var v) || !(v is T t)) return false;
            value = t;
            return true;
        }
    }
}
