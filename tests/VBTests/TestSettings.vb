' Debian's HDF5 library is built without thread safety: the test classes that write and read .hdf files run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
