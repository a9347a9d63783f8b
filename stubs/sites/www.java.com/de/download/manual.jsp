<html><body>
<!-- Sample page for the stand-in proxy: the offline installer's link -->
<a title="Download der Java-Software für Windows Offline" href="https://javadl.sun.com/webapps/download/AutoDL?BundleId=245479">Windows Offline</a>
</body></html>
