// The test classes each start a CRMSiteFixture, which sets the process's PATH and BROWSER_LOG for the stand-in
// browser: classes run one after another, so that one class's fixture does not take the browser from another's.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]
