using System;
using BribeRia.SenseSDK.Resources.VGA;
using imeiWindowsMobileDLL;
using tecladoNumericoIntermec;

// One example for each library part: 001 (embedded images), 002 (device identity), 004 (keypad plane).
class Program
{
    static void Main()
    {
        var images = new Images();
        using (var image = images.GetIImageFromResource("placeholder"))
            Console.WriteLine("001 image 'placeholder': " + image.Length + " bytes");
        Console.WriteLine("001 image 'unknown': " + (images.GetImageFromResource("unknown") == null ? "Nothing" : "found"));

        var device = new DeviceInfo();
        Console.WriteLine("002 Manufacture: " + (device.Manufacture ?? "Nothing"));
        Console.WriteLine("002 Model: " + (device.Model ?? "Nothing"));
        Console.WriteLine("002 Revision: " + (device.Revision ?? "Nothing"));
        Console.WriteLine("002 SerialNumber: " + (device.SerialNumber ?? "Nothing"));
        Console.WriteLine("002 SubscriberID: " + (device.SubscriberID ?? "Nothing"));

        Console.WriteLine("004 plane: " + CN50KeyboardPlane.GetCurrentPlane());
        CN50KeyboardPlane.ToggleKeyboardPlane();
        Console.WriteLine("004 plane after toggle: " + CN50KeyboardPlane.GetCurrentPlane());
        CN50KeyboardPlane.KeyBoardPlane = CN50KeyboardPlane.KeyBoardPlanes.SP2;
        Console.WriteLine("004 plane after setting SP2: " + CN50KeyboardPlane.GetCurrentPlane());
    }
}
