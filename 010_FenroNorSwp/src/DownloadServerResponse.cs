/*
 * Holds the local path of the downloaded file; it has no string form, so GetAsString throws
 * NotSupportedException.
 */
using System;

namespace FenroNor.Swp
{
    public class DownloadServerResponse : ServerResponse
    {
        private readonly string m_fileName;

        public DownloadServerResponse(string fileName)
        {
            m_fileName = fileName;
        }

        public string FileName
        {
            get { return m_fileName; }
        }


        public override string GetAsString()
        {
            throw new NotSupportedException();
        }
    }
}
