namespace NSControls
{
	/// <summary>
	/// Values are explicit, so reordering members keeps stored numbers unchanged.
	/// </summary>
	public enum ZAxis
	{
		red = 0,
		blue = 1,
		green = 2
	}

	public enum ColorSet
	{
		System = 0,
		Web = 1,
		Custom = 2,
		// The name the forms' designer writes for the custom set.
		Basic = Custom
	}

	public enum ColorSortOrder
	{
		Name = 0,
		Brightness = 1,
		Hue = 2,
		Saturation = 3,
		Distance = 4,
		Unsorted = 5,
		// The name the forms' designer writes for the colors in the order given.
		ByColor = Unsorted
	}
}
