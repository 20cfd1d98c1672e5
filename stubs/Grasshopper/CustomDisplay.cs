// Stand-in for Rhino's viewport conduit: Rhino itself is not here, so the display keeps the lines
// and texts it is given for a host to print or inspect instead of drawing them.
using System;
using System.Collections.Generic;
using System.Drawing;
using Rhino.Geometry;

namespace Rhino.Display
{
    public class CustomDisplay : IDisposable
    {
        public CustomDisplay(bool enable) => Enabled = enable;

        public bool Enabled { get; set; }
        public bool IsDisposed { get; private set; }
        public List<(Line Line, Color Color, int Thickness)> Lines { get; } = new List<(Line, Color, int)>();
        public List<(string Text, Plane Plane, double Height, Color Color)> Texts { get; } = new List<(string, Plane, double, Color)>();

        /// <summary>Every display that is alive, as the viewport would draw them.</summary>
        public static List<CustomDisplay> Active { get; } = new List<CustomDisplay>();

        public void AddLine(Line line, Color color, int thickness)
        {
            Lines.Add((line, color, thickness));
            if (!Active.Contains(this)) Active.Add(this);
        }

        public void AddText(string text, Plane plane, double height, Color color)
        {
            Texts.Add((text, plane, height, color));
            if (!Active.Contains(this)) Active.Add(this);
        }

        public void Clear()
        {
            Lines.Clear();
            Texts.Clear();
        }

        public void Dispose()
        {
            IsDisposed = true;
            Active.Remove(this);
        }
    }
}
