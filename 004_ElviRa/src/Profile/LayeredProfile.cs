/*
 * Combines several profiles into one view in which the first layer takes precedence. A value is
 * read from the first layer, other than the last, that has a non-null value, falling back to the
 * last layer. Writes always go to the first layer. Child and parent navigation produce new layered
 * profiles by stepping every layer in parallel, and null layers stay null.
 */
using System;

namespace ElviRa.Profile
{
    public class LayeredProfile : IProfile
    {
        private IProfile[] _layers;
        private IProfile _valuelayer;

        private IProfile BottomLayer
        {
            get { return _layers[_layers.Length - 1]; }
        }

        private IProfile TopLayer
        {
            get { return _layers[0]; }
        }

        public LayeredProfile(params IProfile[] layers)
        {
            _layers = layers;
        }

        /// <summary>
        /// Null layers stay null in the child. An InvalidOperationException from any layer is
        /// rethrown as a general exception that names the path.
        /// </summary>
        private LayeredProfile(IProfile[] layers, string childpath)
        {
            _layers = new IProfile[layers.Length];
            for (int i = 0; i < layers.Length; ++i)
            {
                if (layers[i] != null)
                {
                    try
                    {
                        _layers[i] = layers[i][childpath];
                    }
                    catch (InvalidOperationException)
                    {
                        throw new Exception("Could not resolve profile path: " + childpath);
                    }
                }
            }
        }

        /// <summary>
        /// The bool only separates this parent constructor from the child one; its value is never
        /// read.
        /// </summary>
        private LayeredProfile(IProfile[] layers, bool dummyParent)
        {
            _layers = new IProfile[layers.Length];
            for (int i = 0; i < layers.Length; ++i)
                if (layers[i] != null)
                    _layers[i] = layers[i].Parent;
        }

        public IProfile this[string childpath]
        {
            get { return new LayeredProfile(_layers, childpath); }
        }

        public string Path
        {
            get { return TopLayer.Path; }
        }

        public string Value
        {
            get
            {
                var layer = ValueLayer;
                return layer == null ? (string)null : layer.Value;
            }
            set
            {
                TopLayer.Value = value;
                // After a write, the value is taken from the top layer without searching the
                // layers again.
                _valuelayer = TopLayer;
            }
        }

        public string Name
        {
            get { return TopLayer.Name; }
        }

        public IProfile Parent
        {
            get
            {
                // A layered parent exists only while the top layer has a parent.
                if (TopLayer.Parent != null)
                    return new LayeredProfile(_layers, true);
                return null;
            }
        }

        private IProfile ValueLayer
        {
            get
            {
                // The chosen layer is cached on first read. A value set later directly in an
                // underlying layer does not change which layer is read.
                if (_valuelayer == null)
                {
                    _valuelayer = BottomLayer;
                    // The last layer is left out of the search because it is the fallback anyway.
                    // For layers [user, site, default] with only site set, site is chosen.
                    for (int i = 0; i < _layers.Length - 1; ++i)
                    {
                        if ((_layers[i] != null) && (_layers[i].Value != null))
                        {
                            _valuelayer = _layers[i];
                            break;
                        }
                    }
                }
                return _valuelayer;
            }
        }

        /// <summary>
        /// Appends the new profile at the end, making it the new bottom, fallback layer.
        /// </summary>
        public void AddLayer(IProfile profile)
        {
            var layers = new IProfile[_layers.Length + 1];
            for (int i = 0; i < _layers.Length; ++i)
                layers[i] = _layers[i];
            layers[_layers.Length] = profile;
            _layers = layers;
        }

        public IProfile[] Layers
        {
            get { return _layers; }
        }
    }
}
