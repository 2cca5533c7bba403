// Stand-in for the host program's API: named parameter collections and the pipe network state
// that the host hands to a rule.
using System;
using System.Collections.Generic;
using System.IO;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.Runtime
{
    public class ParamCollection<T>
    {
        private readonly Dictionary<string, T> values = new Dictionary<string, T>();

        public T Value(string name) => values.TryGetValue(name, out var value)
            ? value : throw new KeyNotFoundException("No parameter named " + name);

        public void Add(string name, T value) => values[name] = value;

        public bool Contains(string name) => values.ContainsKey(name);

        public IEnumerable<KeyValuePair<string, T>> Items => values;
    }

    public class ParamDoubleCollection : ParamCollection<double> { }
    public class ParamLongCollection : ParamCollection<long> { }

    public class PipeNetworkState
    {
        private static Dictionary<string, string> ruleStrings;

        /// <summary>The state the host made current before calling a rule.</summary>
        public static PipeNetworkState Current { get; set; }

        public ObjectId CurrentPipeId { get; set; }
        public ObjectId CurrentStructureId { get; set; }
        public bool IsInLayoutMode { get; set; }
        public double LastPipeElevation { get; set; }
        public ParamDoubleCollection ParamsDouble { get; } = new ParamDoubleCollection();
        public ParamLongCollection ParamsLong { get; } = new ParamLongCollection();
        public Dictionary<string, string> ErrorMessages { get; } = new Dictionary<string, string>();

        public void SetDoubleOnCurrentPart(string name, double value) => ParamsDouble.Add(name, value);

        public void SetErrorMsgOnCurrentPart(string name, string message) => ErrorMessages[name] = message;

        /// <summary>The text of a rule catalog resource id, read from the catalog's RuleStrings.txt.</summary>
        public string RuleResourceString(string id)
        {
            if (ruleStrings == null)
            {
                var table = new Dictionary<string, string>();
                foreach (var line in File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "RuleStrings.txt")))
                {
                    var tab = line.IndexOf('\t');
                    if (tab > 0) table[line.Substring(0, tab)] = line.Substring(tab + 1);
                }
                ruleStrings = table;
            }
            return ruleStrings[id];
        }
    }
}
