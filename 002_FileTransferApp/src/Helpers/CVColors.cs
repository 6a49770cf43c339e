using System.Collections.Generic;

namespace FileTransferApp.Helpers
{
    public static class CVColors
    {
        /// <summary>The SVG images draw their button background in black; the map paints it in the given "RRGGBB" colour.</summary>
        public static Dictionary<string, string> ReplaceMapColorBtnBG(string hex)
        {
            return new Dictionary<string, string> { { "#000000", "#" + hex } };
        }
    }
}
