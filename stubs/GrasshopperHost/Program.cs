// Host example standing in for Grasshopper, which can't be had here: it does Grasshopper's part and no
// more. It loads the built plug-in, prints its library info and components, then runs a definition:
// components created from their classes with input values, solved in order again and again at an
// interval on a WinForms message loop (so the components' own timers tick), printing every output and
// runtime message of each solution.
//   mono GrasshopperHost.exe <Firefly.dll> [definition.txt]
// A definition has one line per component, "ClassName Nick=value Nick=value", where a value is true/false,
// a number, text ("quoted" when it has spaces) or a list a|b|c; and the lines "interval <ms>" and
// "solutions <count>" (0 runs until the window is closed or the process is stopped).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Grasshopper;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;

static class Program
{
    [STAThread]
    static int Main(string[] args)
    {
        if (args.Length < 1) { Console.Error.WriteLine("usage: GrasshopperHost <plug-in.dll> [definition.txt]"); return 2; }
        var pluginDir = Path.GetDirectoryName(Path.GetFullPath(args[0]));
        AppDomain.CurrentDomain.AssemblyResolve += (_, e) =>
        {
            var file = Path.Combine(pluginDir, new AssemblyName(e.Name).Name + ".dll");
            return File.Exists(file) ? Assembly.LoadFrom(file) : null;
        };
        var plugin = Assembly.LoadFrom(args[0]);
        var types = plugin.GetTypes();
        foreach (var info in types.Where(t => typeof(GH_AssemblyInfo).IsAssignableFrom(t) && !t.IsAbstract).Select(t => (GH_AssemblyInfo)Activator.CreateInstance(t)))
            Console.WriteLine($"{info.AssemblyName} {info.AssemblyVersion} by {info.AuthorName} ({info.AuthorContact}), icon {info.AssemblyIcon?.Width}x{info.AssemblyIcon?.Height}\n  {info.AssemblyDescription}");
        var components = types.Where(t => typeof(GH_Component).IsAssignableFrom(t) && !t.IsAbstract).OrderBy(t => t.Name).ToList();
        foreach (var type in components)
        {
            var c = (GH_Component)Activator.CreateInstance(type);
            Console.WriteLine($"  {type.Name,-28} {c.Category}/{c.SubCategory}: {c.Name} [{c.Exposure}] in: {string.Join(", ", c.Params.Input.Select(p => p.NickName))}; out: {string.Join(", ", c.Params.Output.Select(p => p.NickName))}");
        }
        if (args.Length < 2) return 0;

        var doc = new GH_Document();
        Instances.DocumentServer.AddDocument(doc);
        int interval = 100, solutions = 20;
        foreach (var raw in File.ReadAllLines(args[1]))
        {
            var words = Regex.Matches(raw.Split('#')[0], "[^\\s\"]*\"[^\"]*\"|\\S+").Cast<Match>().Select(m => m.Value).ToList();
            if (words.Count == 0) continue;
            if (words[0] == "interval") { interval = int.Parse(words[1], CultureInfo.InvariantCulture); continue; }
            if (words[0] == "solutions") { solutions = int.Parse(words[1], CultureInfo.InvariantCulture); continue; }
            var type = components.FirstOrDefault(t => t.Name == words[0]) ?? throw new ArgumentException("no component " + words[0]);
            var component = (GH_Component)Activator.CreateInstance(type);
            foreach (var pair in words.Skip(1).Select(w => w.Split(new[] { '=' }, 2)))
            {
                var param = component.Params.Input.FirstOrDefault(p => string.Equals(p.NickName, pair[0], StringComparison.OrdinalIgnoreCase))
                            ?? throw new ArgumentException($"{type.Name} has no input {pair[0]}");
                ((GH_Param)param).SetPersistentData(pair[1].Trim('"').Split('|').Select(Value).ToArray());
            }
            doc.AddObject(component, false);
        }

        var canvas = new GH_Canvas();
        canvas.CreateControl();
        _ = canvas.Handle;
        Instances.ActiveCanvas = canvas;
        var count = 0;
        var timer = new Timer { Interval = Math.Max(1, interval) };
        timer.Tick += (_, _) =>
        {
            doc.NewSolution(true);
            Print(doc, ++count);
            if (solutions > 0 && count >= solutions) { timer.Stop(); Application.Exit(); }
        };
        timer.Start();
        Application.Run();
        Instances.DocumentServer.RemoveDocument(doc);
        return 0;
    }

    static object Value(string text) =>
        bool.TryParse(text, out var b) ? b
        : int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out var i) ? i
        : double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out var d) ? d
        : (object)text;

    static void Print(GH_Document doc, int solution)
    {
        Console.WriteLine($"-- solution {solution}");
        foreach (var component in doc.Objects.OfType<GH_Component>())
        {
            var outputs = component.Params.Output.Select(p => p.NickName + "=" + Show(p));
            Console.WriteLine($"{component.GetType().Name}: {string.Join("  ", outputs)}");
            foreach (var (level, text) in component.RuntimeMessages) Console.WriteLine($"  ! {level}: {text}");
        }
        var displays = Rhino.Display.CustomDisplay.Active;
        if (displays.Count > 0)
            Console.WriteLine($"display: {displays.Sum(d => d.Lines.Count)} lines, texts [{string.Join(", ", displays.SelectMany(d => d.Texts).Select(t => t.Text))}]");
    }

    static string Show(IGH_Param param)
    {
        if (param.VolatileBranches.Count > 1)
            return string.Join(" ", param.VolatileBranches.Select(b => "{" + b.Key + "}[" + string.Join(", ", b.Value) + "]"));
        var data = param.VolatileData;
        return data.Count == 1 ? Convert.ToString(data[0], CultureInfo.InvariantCulture) : "[" + string.Join(", ", data.Select(v => Convert.ToString(v, CultureInfo.InvariantCulture))) + "]";
    }
}
