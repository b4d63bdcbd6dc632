/*
 * Shapes the parts of a bulk command summary. Oid token lists become count-only or
 * count-plus-tokens result items, and failed-command JSON objects are gathered into a failures
 * result. A failed command's output is built as its own mapping plus an error object holding the
 * message and the command's source index.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using YamlDotNet.RepresentationModel;

using ElviRa.AssetRepository.Bulk;
using Newtonsoft.Json.Linq;

namespace ElviRa.AssetRepository.Helpers
{
    public class YamlCommandResultHelper
    {
        public static ProcessBulkCommandActionResult CreateResultItem(IList<string> oidTokens, bool includeOidTokens)
        {
            if (includeOidTokens)
            {
                // When tokens are wanted, the full result carries both the count and the tokens;
                // otherwise only the count is kept.
                return new ProcessBulkCommandFullResult
                {
                    Count = oidTokens.Count(),
                    OidTokens = oidTokens.ToArray(),
                };
            }

            return new ProcessBulkCommandActionResult
            {
                Count = oidTokens.Count(),
            };
        }

        public static ProcessBulkCommandFailuresResult CreateCommandFailuresResult(IEnumerable<JObject> failures)
        {
            return new ProcessBulkCommandFailuresResult
            {
                Count = failures.Count(),
                Commands = failures.ToArray()
            };
        }

        public static JObject CreateFailedCommandOutputNode(YamlMappingNode node, int sourceCommandIndex, Exception exception)
        {
            var errorNode = new JObject
            {
                { AssetRepositoryConstants.ErrorMessageKey, exception.Message},
                { AssetRepositoryConstants.ErrorSourceCommandIndexKey, sourceCommandIndex }
            };

            // The failed command's mapping is copied into JSON and the error object is appended
            // under ErrorKey; the mapping must not already contain that key, since JObject.Add
            // rejects a duplicate property name.
            var outputNode = node.JObjectFromMappingNode();
            outputNode.Add(AssetRepositoryConstants.ErrorKey, errorNode);

            return outputNode;
        }
    }
}
