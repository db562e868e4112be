/*
 * Checks three services against fakes. UrlService picks an address from an environment name,
 * MinimisedWindowService maps a page path to a view name, and ScreenLocationService works with the
 * screen bounds in scaled units.
 */
using System.Drawing;
using EvvovelToolbar.Config;
using EvvovelToolbar.Services;
using Xunit;

namespace EvvovelToolbar.Tests
{
    public class ServicesTests
    {
        [Theory]
        [InlineData("", "https://host.test")]
        [InlineData(null, "https://host.test")]
        [InlineData("sandbox", "http://sandbox.test")]
        [InlineData("dev", "https://dev-host.test")]
        public void UrlService_maps_the_environment_the_page_names_to_its_address(string environment, string expected)
        {
            var settings = new FakeAppSettings { BaseUrl = "host.test", SandboxUrl = "http://sandbox.test" };
            Assert.Equal(expected, new UrlService(settings).GetUrl(environment));
        }

        [Theory]
        [InlineData("/outbound/new", "outbound")]
        [InlineData("/messages", "messages")]
        [InlineData("/set-room-name", "call-patient")]
        [InlineData("/current-patient/1", "video-call")]
        [InlineData("/settings", "")]
        [InlineData(null, "")]
        public void MinimisedWindowService_names_the_view_a_path_belongs_to(string path, string expected)
        {
            // Paths that match no view, and null, both give an empty name; /set-room-name belongs
            // to the call-patient view.
            Assert.Equal(expected, new MinimisedWindowService().DetermineMinimisedPath(path));
        }

        [Fact]
        public void ScreenLocationService_works_in_scaled_units()
        {
            // 1920 physical pixels shown as 960 units: a scale of 0.5.
            var service = new ScreenLocationService(new FakeScreenUtility(new Rectangle(0, 0, 1920, 1080), 960));
            Assert.Equal(new System.Windows.Point(192, 108), service.GetStartPoint());
            Assert.True(service.IsPointOnScreen(100, 100));
            // At x = 1000 the point is past the scaled width of 960, so it is off screen even
            // though it lies inside 1920 physical pixels.
            Assert.False(service.IsPointOnScreen(1000, 100));
            Assert.False(service.IsPointOnScreen(0, 0));
        }
    }
}
