using System.IO;
using System.Windows.Forms;

namespace GPSMissionWM5PPC
{
	/// <summary>
	/// The built-in camera, used when the camera dialog fails: the player picks a picture, of
	/// which a copy is made that the caller may delete.
	/// </summary>
	public class Camera
	{
		/// <summary>
		/// Returns the path of the new photo (a .jpg copy), or "" when none was taken.
		/// </summary>
		public string OpenBuildInCamera()
		{
			using (OpenFileDialog dialog = new OpenFileDialog())
			{
				dialog.Filter = "Photos (*.jpg)|*.jpg";
				if (dialog.ShowDialog() != DialogResult.OK)
				{
					return "";
				}
				string photo = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".jpg");
				File.Copy(dialog.FileName, photo);
				return photo;
			}
		}
	}
}
