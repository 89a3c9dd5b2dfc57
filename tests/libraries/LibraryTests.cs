/*
 * Tests three library types: an image reader that returns resource streams by name and null for
 * unknown names, a device-information class whose properties should reflect environment variables
 * set before it is built, and a static keyboard-plane holder that is set, toggled and read back.
 * The keyboard tests share static plane state, so each one starts by setting a known plane.
 */
using System;
using System.IO;
using BribeRia.SenseSDK.Resources.VGA;
using imeiWindowsMobileDLL;
using tecladoNumericoIntermec;
using Xunit;

public class ImagesTests
{
    [Fact]
    public void AnEmbeddedImageIsReadByNameAndAnUnknownNameGivesNothing()
    {
        var images = new Images();
        // Both readers get the same name. The second stream is expected to start at position zero
        // and to match the first in length.
        using (var stream = images.GetImageFromResource("placeholder"))
        using (var copy = images.GetIImageFromResource("placeholder"))
        {
            Assert.Equal(0, copy.Position);
            Assert.Equal(stream.Length, copy.Length);
            // The first four bytes are checked against the start of the PNG signature.
            Assert.Equal(new byte[] { 0x89, (byte)'P', (byte)'N', (byte)'G' }, new BinaryReader(copy).ReadBytes(4));
        }
        Assert.Null(images.GetImageFromResource("unknown"));
        Assert.Null(images.GetIImageFromResource("unknown"));
    }
}

public class DeviceInfoTests
{
    [Fact]
    public void TheDeviceIdentityIsReadThroughTapiAndAnAbsentValueIsNothing()
    {
        Environment.SetEnvironmentVariable("DEVICE_MANUFACTURER", "Intermec");
        Environment.SetEnvironmentVariable("DEVICE_MODEL", "CN50");
        Environment.SetEnvironmentVariable("DEVICE_REVISION", "1.2");
        Environment.SetEnvironmentVariable("DEVICE_SERIAL_NUMBER", "352000000000001");
        // Clearing this variable sets up the absent case that the last assertion checks.
        Environment.SetEnvironmentVariable("DEVICE_SUBSCRIBER_ID", null);

        var device = new DeviceInfo();

        Assert.Equal("Intermec", device.Manufacture);
        Assert.Equal("CN50", device.Model);
        Assert.Equal("1.2", device.Revision);
        Assert.Equal("352000000000001", device.SerialNumber);
        Assert.Null(device.SubscriberID);
    }
}

public class KeyboardPlaneTests
{
    [Fact]
    public void ThePlaneIsReadToggledAndSet()
    {
        CN50KeyboardPlane.KeyBoardPlane = CN50KeyboardPlane.KeyBoardPlanes.Normal;
        Assert.Equal(CN50KeyboardPlane.KeyBoardPlanes.Normal, CN50KeyboardPlane.GetCurrentPlane());

        // From Normal, a single toggle is expected to land on SP1.
        CN50KeyboardPlane.ToggleKeyboardPlane();
        Assert.Equal(CN50KeyboardPlane.KeyBoardPlanes.SP1, CN50KeyboardPlane.GetCurrentPlane());

        CN50KeyboardPlane.KeyBoardPlane = CN50KeyboardPlane.KeyBoardPlanes.Normal;
        Assert.Equal(CN50KeyboardPlane.KeyBoardPlanes.Normal, CN50KeyboardPlane.GetCurrentPlane());
    }

    [Fact]
    public void SettingAPlaneTheKeypadNeverReachesStopsAfterOneFullCycle()
    {
        CN50KeyboardPlane.KeyBoardPlane = CN50KeyboardPlane.KeyBoardPlanes.SP2;

        // The keypad is expected never to reach Unknown, so after the attempt the plane must still
        // be SP2.
        CN50KeyboardPlane.KeyBoardPlane = CN50KeyboardPlane.KeyBoardPlanes.Unknown;

        Assert.Equal(CN50KeyboardPlane.KeyBoardPlanes.SP2, CN50KeyboardPlane.GetCurrentPlane());
    }
}
