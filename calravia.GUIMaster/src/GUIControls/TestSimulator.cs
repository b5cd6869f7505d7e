/*
 * Simulates a test run on a background thread and reports its start and end through static events.
 * A shared static flag gates both events: started fires only when no run is flagged, and ended
 * fires only while one is. Because of this, StopTest can end a run early with Aborted, and the
 * thread's later result is then dropped.
 */
using System.Threading;

namespace calravia.GUIMaster.GUIControls {
    internal class TestSimulator {
        internal static bool _testRunning = false;

        internal static event System.EventHandler TestStarted;
        internal static event TestEndedEventHandler TestEnded;

        internal static void SimulateTest(int duration, string testName) {
            Thread processThread = new Thread(new ThreadStart(() => {
                RaiseTestStarted(testName);
                Thread.Sleep(duration);
                // Next(0, 10) gives 0 to 9, so 6 to 9 give Ko and 0 to 5 give Ok.
                int val = (new System.Random().Next(0, 10));
                TestResult result = (val > 5) ? TestResult.Ko : TestResult.Ok;
                RaiseTestEnded(result, testName);
            }));
            processThread.Start();
        }

        internal static void SimulateTest(string testName) {
            SimulateTest(0, testName);
        }


        internal static void StopTest(string testName) {
            RaiseTestEnded(TestResult.Aborted, testName);
        }

        private static void RaiseTestStarted(string testName) {
            if (_testRunning) {
                return;
            }
            _testRunning = true;

            if (TestStarted != null) {
                // The test name is passed as the event's sender.
                TestStarted(testName, null);
            }
        }

        private static void RaiseTestEnded(TestResult result, string testName) {
            if (!_testRunning) {
                return;
            }
            _testRunning = false;

            if (TestEnded != null) {
                TestEnded(result, testName);
            }
        }
    }
}
