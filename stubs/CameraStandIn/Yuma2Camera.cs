// Stand-in for the Trimble camera app (Yuma2Camera.exe): it takes a photo, saving a new JPG into
// My Pictures, when it starts and each time its trigger file Yuma2Camera.shutter appears there
// (as a user pressing the shutter), and runs until it is killed.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Threading;

static class Yuma2Camera
{
    static void Main()
    {
        string pictures = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures);
        string shutter = Path.Combine(pictures, "Yuma2Camera.shutter");
        Directory.CreateDirectory(pictures);
        Thread.Sleep(2000);   // the user frames the first shot
        for (int photo = 1; ; photo++)

        {
            using (var image = new Bitmap(320, 240))
            using (var g = Graphics.FromImage(image))
            {
                g.Clear(Color.FromArgb(40 * photo % 256, 120, 200));
                g.DrawString("Photo " + photo, SystemFonts.DefaultFont, Brushes.White, 10, 10);
                image.Save(Path.Combine(pictures, DateTime.Now.ToString("yyyyMMdd_HHmmss_fff") + ".JPG"), ImageFormat.Jpeg);
            }
            while (!File.Exists(shutter)) Thread.Sleep(200);
            File.Delete(shutter);
        }
    }
}
