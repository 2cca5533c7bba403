// Stand-in for the host program's API: named parameter collections and the pipe network state
// that the host hands to a rule.
using System;
using System.Collections.Generic;
using System.IO;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.Runtime
{
    public enum ParamAccessType { Input, Output }

    public interface IParam
    {
        string DisplayName { get; set; }
        ParamAccessType Access { get; set; }
    }

    public class Param<T> : IParam
    {
        public string Name { get; internal set; }
        public T Value { get; set; }
        public string DisplayName { get; set; }
        public ParamAccessType Access { get; set; }
    }

    /// <summary>Named parameters; Add on an existing name updates it, Value on a missing one throws.</summary>
    public class ParamCollection<TParam, T> where TParam : Param<T>, new()
    {
        private readonly Dictionary<string, TParam> items = new Dictionary<string, TParam>();

        public T Value(string name) => items.TryGetValue(name, out var param)
            ? param.Value : throw new KeyNotFoundException("No parameter named " + name);

        public TParam Add(string name, T value)
        {
            if (!items.TryGetValue(name, out var param)) items.Add(name, param = new TParam { Name = name });
            param.Value = value;
            return param;
        }

        public bool Contains(string name) => items.ContainsKey(name);

        public IEnumerable<TParam> Items => items.Values;
    }

    public class ParamLong : Param<long> { }
    public class ParamDoubleCollection : ParamCollection<ParamDouble, double> { }
    public class ParamLongCollection : ParamCollection<ParamLong, long> { }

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
