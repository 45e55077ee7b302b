Namespace WCF


End Namespace
