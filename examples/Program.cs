/*
 * Calls each library once and prints what it returns to the console. The image and device-identity
 * lines are independent of each other. The keypad lines depend on order: they read the plane, send
 * one Fn press, read it again, and then ask for SP2.
 */
using System;
using BribeRia.SenseSDK.Resources.VGA;
using imeiWindowsMobileDLL;
using tecladoNumericoIntermec;

// One example for each library part: embedded images, device identity, keypad plane.
class Program
{
    static void Main()
    {
        var images = new Images();
        using (var image = images.GetIImageFromResource("placeholder"))
            Console.WriteLine("Images 'placeholder': " + image.Length + " bytes");
        Console.WriteLine("Images 'unknown': " + (images.GetImageFromResource("unknown") == null ? "Nothing" : "found"));

        var device = new DeviceInfo();
        // Any identity field that comes back null prints as "Nothing" through the ?? operator.
        Console.WriteLine("DeviceInfo Manufacture: " + (device.Manufacture ?? "Nothing"));
        Console.WriteLine("DeviceInfo Model: " + (device.Model ?? "Nothing"));
        Console.WriteLine("DeviceInfo Revision: " + (device.Revision ?? "Nothing"));
        Console.WriteLine("DeviceInfo SerialNumber: " + (device.SerialNumber ?? "Nothing"));
        Console.WriteLine("DeviceInfo SubscriberID: " + (device.SubscriberID ?? "Nothing"));

        Console.WriteLine("CN50KeyboardPlane plane: " + CN50KeyboardPlane.GetCurrentPlane());
        CN50KeyboardPlane.ToggleKeyboardPlane();
        Console.WriteLine("CN50KeyboardPlane plane after toggle: " + CN50KeyboardPlane.GetCurrentPlane());
        // The setter presses Fn and re-reads the plane until it is SP2, stopping if the reading
        // returns to where it started; when every read gives Unknown, only one press is sent.
        CN50KeyboardPlane.KeyBoardPlane = CN50KeyboardPlane.KeyBoardPlanes.SP2;
        Console.WriteLine("CN50KeyboardPlane plane after setting SP2: " + CN50KeyboardPlane.GetCurrentPlane());
    }
}
