/*
 * Runs a full topology discovery inside the current process. It prepares the environment, then
 * runs FullTopologyJob with a description built from the config, progress sent to JeLog, and
 * in-memory result storage. It deserializes the binary result the job wrote. It then reads the
 * database file that the result names into a TopologyResult and deletes that file.
 */
using System;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using ValteMex.MSP.Topology.Models.Models;
using ValteMex.NTM.BusinessLayer.Jobs;
using ValteMex.NTM.BusinessLayer.Models;
using ValteMex.MSP.Topology.Adapter.Driver;
using ValteMex.MSP.Topology.Adapter.Utility;

namespace ValteMex.MSP.Topology.Adapter
{
    public class TopologyScanner : ITopologyScanner
    {
        /// <summary>
        /// Receives each progress message during Execute and writes to the console unless replaced.
        /// </summary>
        public System.Action<string> JeLog { get; set; } = System.Console.WriteLine;
        public TopologyResult Execute(TopologyJob config)
        {
            if (config == null)
            {
                throw new ArgumentNullException(nameof(config));
            }

            // Must run before the job, because it sets the paths and defaults the engine reads.
            EnvPrepare.Prepare();

            var baseJob = new FullTopologyJob();
            var storage = new StorageService();
            var description = new DescriptionService(config);

            baseJob.Execute(new InProcessJobRunner(
                () => description,
                () => new ProgressService(JeLog),
                () => storage
                ));
            
            // If the job closed no stream, the empty array makes BinaryFormatter throw
            // SerializationException instead of returning null.
            using (var stream = new MemoryStream(storage.LastStream ?? new byte[0]))
            {
                var formatter = new BinaryFormatter();
                // A result of any other type writes "Failed !" and returns null.
                if (formatter.Deserialize(stream) is FullTopologyJobResult result)
                {
                    var res = ModelExtractor.Export(result.FullPath);
                    // Deleting only after Export returns means the database connection has already
                    // been disposed.
                    File.Delete(result.FullPath);
                    return res;
                }

                System.Console.WriteLine("Failed !");
                return null;
            }
        }
    }
}
