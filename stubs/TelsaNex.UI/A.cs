// Stand-in for the shipped build's hidden string and value tables. It decodes nothing and holds
// no text: every string is null and the value is never given.
namespace A
{
	public static class L
	{
		public static string A(int index)
		{
			return null;
		}
	}

	public static class F
	{
		public static uint d_;
	}
}
