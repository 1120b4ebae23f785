/*
 * Carries the client ids for one document import, together with a created flag and two counters
 * (all documents and imported documents) that callers update.
 */
namespace GaldaTix.WebMagazinSync
{
    public class ImportDocumentInfo
    {
        private readonly int idClient;
        private readonly int idInternalClient;

        /// <summary>
        /// Leaves both client ids at 0.
        /// </summary>
        public ImportDocumentInfo()
        {
        }

        public ImportDocumentInfo(int idClient, int idInternalClient)
        {
            this.idClient = idClient;
            this.idInternalClient = idInternalClient;
        }

        public int IDInternalClient
        {
            get { return idInternalClient; }
        }

        public int IdClient
        {
            get { return idClient; }
        }

        public bool DocumentCreated { get; set; }
        public int StatDocAll { get; set; }
        public int StatDocImported { get; set; }
    }
}
