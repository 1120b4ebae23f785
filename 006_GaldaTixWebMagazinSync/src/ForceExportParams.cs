/*
 * Holds two export flags, AllImages and ResetDocuments, set in the constructor; both properties
 * have public setters, so they can still change afterwards.
 */
using GaldaTix.Utils;
using GaldaTix.Utils.Data;

namespace GaldaTix.WebMagazinSync
{
    internal class ForceExportParams
    {
        public ForceExportParams(bool allImages, bool resetDocuments)
        {
            AllImages = allImages;
            ResetDocuments = resetDocuments;
        }

        public bool AllImages { get; set; }

        public bool ResetDocuments { get; set; }
    }
}
