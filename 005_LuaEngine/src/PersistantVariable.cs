using System;

namespace LuaEngine
{
    /// <summary>
    /// A value a script keeps across restarts, stored in the "persistantVariables" collection of
    /// the LiteDB file. DeletedAt set means deleted.
    /// </summary>
    public class PersistantVariable
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public object Value { get; set; }
        public string DataType { get; set; }
        public DateTime CreatedAt { get; set; }
        public DateTime UpdatedAt { get; set; }
        public DateTime? DeletedAt { get; set; }
    }
}
