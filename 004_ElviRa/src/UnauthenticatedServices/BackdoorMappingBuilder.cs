/*
 * A MappingBuilder that accepts only a BackdoorServices retriever, adding nothing else.
 */
using ElviRa.Meta;
using ElviRa.Retrieval;

namespace ElviRa.UnauthenticatedServices{
    public class BackdoorMappingBuilder : MappingBuilder{
        public BackdoorMappingBuilder(BackdoorServices retriever, IMetaModel meta)
            : base(retriever, meta){}
    }
}
