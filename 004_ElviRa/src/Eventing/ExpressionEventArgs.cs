/*
 * Event arguments naming the changed expression asset, with a services object that handlers
 * receive along with it.
 */
using System;

namespace ElviRa.Eventing
{
    public class ExpressionEventArgs : EventArgs
    {
        public Oid ExpressionOid { get; private set; }
        public IServices Service { get; private set; }            

		public ExpressionEventArgs(Oid expression, IServices service)
		{
            ExpressionOid = expression;
            Service = service;
		}
    }
}
