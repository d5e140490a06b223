/*
 * An error report from a client that adds itself to LOGS.json in the current directory. Save reads
 * the whole file into a list, puts this entry at index 0 so the newest report comes first, then
 * rewrites the file. The static semaphore turns this read-modify-write into one step per process.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;

namespace Models.Swagger
{
    public class ClientError
    {
        public string Uid { get; set; }
        public string Type { get; set; }
        public string Device { get; set; }
        public string IP { get; set; }
        public DateTime Time { get; set; }
        public string Location { get; set; }
        public string Message { get; set; }
        public string Stack { get; set; }
        /// <summary>
        /// One save at a time, so parallel reports don't overwrite each other's entries.
        /// </summary>
        private static readonly SemaphoreSlim fileLock = new SemaphoreSlim(1, 1);
        public async Task Save()
        {
            string path = Directory.GetCurrentDirectory() + "/LOGS.json";
            await fileLock.WaitAsync();
            try
            {
                List<ClientError> errorLogs = new List<ClientError>();
                if (File.Exists(path) == true)
                {
                    string strValue = File.ReadAllText(path);
                    errorLogs = JsonSerializer.Deserialize<List<ClientError>>(strValue);
                }
                errorLogs.Insert(0, this);

                using (StreamWriter streamWriter = new StreamWriter(path, append: false))
                {
                    await JsonSerializer.SerializeAsync(streamWriter.BaseStream, errorLogs, new JsonSerializerOptions { WriteIndented = true });
                }
            }
            finally
            {
                // Released in finally, so a failed read or write does not leave later saves
                // waiting forever.
                fileLock.Release();
            }
        }
    }
}
