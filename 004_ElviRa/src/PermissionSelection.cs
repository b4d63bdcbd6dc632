/*
 * Maps permission tokens to a PermissionState in a Hashtable, and reports NotSet for tokens never
 * assigned. NamedBit access goes through the bit's Name, so a bit and its name share one entry.
 * Has treats only Grant as held. HasAll and HasSome apply Has across a token list or a
 * NamedBitCollection and stop at the first result that decides the answer.
 */
using System.Collections;

namespace ElviRa
{
    public class PermissionSelection
    {
        private IDictionary _permissions;

        public PermissionSelection()
        {
            _permissions = new Hashtable();
        }

        public PermissionState this[string token]
        {
            get
            {
                // The Contains check comes first, so an unknown token yields NotSet instead of
                // unboxing a missing value.
                if (_permissions.Contains(token))
                {
                    return (PermissionState)_permissions[token];
                }
                else
                {
                    return PermissionState.NotSet;
                }
            }
            set
            {
                _permissions[token] = value;
            }
        }

        public PermissionState this[NamedBit bit]
        {
            get
            {
                return this[bit.Name];
            }
            set
            {
                this[bit.Name] = value;
            }
        }

        public bool Has(string token)
        {
            return PermissionState.Grant == this[token];
        }

        public bool Has(NamedBit bit)
        {
            return Has(bit.Name);
        }

        public bool HasAll(params string[] tokens)
        {
            // With no tokens the loop never runs, so HasAll returns true here and HasSome returns
            // false.
            foreach (string token in tokens)
            {
                if (!Has(token)) return false;
            }
            return true;
        }

        public bool HasSome(params string[] tokens)
        {
            foreach (string token in tokens)
            {
                if (Has(token)) return true;
            }
            return false;
        }

        public bool HasAll(NamedBitCollection bits)
        {
            foreach (NamedBit bit in bits)
            {
                if (!Has(bit)) return false;
            }
            return true;
        }

        public bool HasSome(NamedBitCollection bits)
        {
            foreach (NamedBit bit in bits)
            {
                if (Has(bit)) return true;
            }
            return false;
        }
    }
}
