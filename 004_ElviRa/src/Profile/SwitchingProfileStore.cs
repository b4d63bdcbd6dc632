/*
 * Profile store that picks its implementation on first use. When the key provider reports
 * significance, reads go to the keyed area of the backing store with fallback to the shared area,
 * and writes go to the keyed area. Otherwise the backing store is used directly.
 */
namespace ElviRa.Profile
{
    public class SwitchingProfileStore : IProfileStore
	{
		private readonly IProfileKeyProvider _keyProvider;
		private readonly IProfileStore _backingStore;
		private IProfileStore _implementation;

		public SwitchingProfileStore(IProfileKeyProvider keyProvider, IProfileStore backingStore)
		{
			_keyProvider = keyProvider;
			_backingStore = backingStore;
		}

		public string GetValue(ProfilePath path)
		{
			return Implementation.GetValue(path);
		}

		public void SetValue(ProfilePath path, string value)
		{
			Implementation.SetValue(path, value);
		}

		private IProfileStore Implementation
		{
		    // The choice is cached, so later changes to the provider's significance or key have no
		    // effect on this instance.
		    get { return _implementation ?? (_implementation = _keyProvider.HasSignificance ? KeyedStore : _backingStore); }
	    }

	    private IProfileStore KeyedStore
		{
			get { return new LayeredProfileStore(new KeyedProfileStore(_keyProvider.ProfileKey, _backingStore), _backingStore); }
		}
	}
}
