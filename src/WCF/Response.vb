Imports SSTools

Namespace WCF


End Namespace
