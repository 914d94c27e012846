/*
 * Tests the evaluation clock and the activation of MainForm, both on its own and as part of the
 * tray form that TrayHost builds. TrayHost puts the FirstStart registry value back after each
 * test. Each test stores a first start some days back, then checks the days left, whether the form
 * is visible, its timer or the activation reply.
 */
using System;
using System.Globalization;
using System.Windows.Forms;
using CherryTomato_Server;
using Xunit;

namespace SystemTrayIcon.Tests
{
	/// <summary>
	/// The licence check of the tray program: a 30-day evaluation from the stored first start, and
	/// activation that only the licence server can accept (its stand-in refuses every one).
	/// </summary>
	public class LicenceTests : TrayHost
	{
		/// <summary>
		/// Writes today minus daysAgo in the invariant yyyy-MM-dd form that firstStart parses; a
		/// negative count puts the date in the future.
		/// </summary>
		static void StoreFirstStart(int daysAgo)
		{
			using (Microsoft.Win32.RegistryKey k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(MainForm.LicenseKey))
				k.SetValue("FirstStart", DateTime.Now.AddDays(-daysAgo).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture));
		}

		[Fact]
		public void Evaluation_days_are_counted_from_the_stored_first_start()
		{
			// Passing false means no exception when there is no value yet, so the constructor
			// below stores today as the first start.
			using (Microsoft.Win32.RegistryKey k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(MainForm.LicenseKey))
				k.DeleteValue("FirstStart", false);
			using (MainForm licence = new MainForm())
			{
				Assert.Equal(DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), Raw(MainForm.LicenseKey, "FirstStart"));
				Assert.Equal(30, licence.evaluationDaysLeft());
				StoreFirstStart(10);
				Assert.Equal(20, licence.evaluationDaysLeft());
				StoreFirstStart(31);
				// 31 days used gives 30 - 31 = -1; a date 5 days ahead makes the used days
				// negative, which evaluationDaysLeft also reports as expired.
				Assert.Equal(-1, licence.evaluationDaysLeft());
				StoreFirstStart(-5);
				Assert.True(licence.evaluationDaysLeft() < 0);
			}
		}

		[Fact]
		public void Expired_evaluation_shows_the_licence_form_at_start()
		{
			StoreFirstStart(31);
			NewForm();
			MainForm licence = Field<MainForm>("licenseform");
			Assert.True(licence.Visible);
			Assert.False(licence.isValidLicense());
			Assert.Equal("License to: [Evaluation]", Field<ToolStripMenuItem>("activateLicenseToolStripMenuItem").Text);
		}

		[Fact]
		public void Within_the_evaluation_the_form_shows_and_the_menu_item_reopens_it_with_its_timer()
		{
			StoreFirstStart(3);
			NewForm();
			MainForm licence = Field<MainForm>("licenseform");
			Assert.True(licence.Visible);
			// Form_Main is expected to switch off the timer that the MainForm constructor starts,
			// until the menu item turns it back on.
			Assert.False(licence.timer.Enabled);
			licence.Visible = false;

			Field<ToolStripMenuItem>("activateLicenseToolStripMenuItem").PerformClick();

			Assert.True(licence.Visible);
			Assert.True(licence.timer.Enabled);
		}

		[Fact]
		public void Activation_is_refused_by_the_licence_server()
		{
			using (MainForm licence = new MainForm())
			{
				bool raised = false;
				licence.validLicenseEvent += delegate { raised = true; };

				// The reply does not begin with "ACCEPTED ", so grantee stays null and
				// validLicenseEvent is never raised.
				string reply = licence.activate("Test User", "ABCD-EFGH-1234");

				Assert.StartsWith("REFUSED", reply);
				Assert.Contains("Test User", reply);
				Assert.False(licence.isValidLicense());
				Assert.Equal("[Evaluation]", licence.grantedTo());
				Assert.False(raised);
			}
		}
	}
}
