' Compile-only declarations of classes that open issues bring. Each issue deletes its block when its
' real classes (or its files, now outside the build) come in; nothing here is called by a job.
