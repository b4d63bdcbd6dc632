using System.Collections.Generic;
using System.IO;
using System.Linq;
using ElviRa.AssetRepository.Bulk;
using YamlDotNet.RepresentationModel;
using YamlDotNet.Serialization;

namespace ElviRa.AssetRepository.Helpers
{
    public static class SubSelectQueryHelper
    {
        /// <summary>
        /// Performs the retrieve query then selects Oids for the query results.
        /// </summary>
        /// <param name="processYamlQuery">the processor to perform the yaml query</param>
        /// <param name="queryNode">the YAML node to serialize as the query</param>
        /// <returns>the Oids from the query results</returns>
        public static IEnumerable<string> SelectOids(IProcessYamlQuery processYamlQuery, YamlNode queryNode)
        {
            var serializerBuilder = new SerializerBuilder();

            var serializer = serializerBuilder.Build();

            using (var sw = new StringWriter())
            {
                serializer.Serialize(sw, queryNode);

                var yamlString = sw.ToString();

                var result = processYamlQuery.Retrieve(yamlString);

                // ToList runs inside the using block, so the results are materialized before the
                // writer is disposed. Tokens are momentless.
                return result.Select(obj => obj as ElviRa.Asset).Select(asset => asset.Oid.Momentless.Token).ToList();
            }
        }
    }
}
