namespace Utility.Matrices;
using System;
public class Reorder {
    public int[] Perm;

    public int[] PermInverse;

    /// <summary>
    /// Uses the row pointers and column indices of A as the adjacency graph; the stored values are
    /// not read.
    /// </summary>
    public void Compute(SparseMatrix<int> A, bool isReverse) {
        this.Compute(A.RowPointers, A.ColumnIndices, isReverse);
    }

    /// <summary>
    /// re-implementation of the SPARSEPAK RCM ordering function.
    /// </summary>
    public void Compute(int[] ia, int[] ja, bool isReverse) {
        int N = ia.Length - 1;
        var ds=new Struct {
            // Initialize
            vn=this,
            ia= ia,
            ja= ja,
            N= N,
        };
       
        SetupPermutationArray(ref ds);
        RootedLevelStructure(ref ds);

        // Reversing the Cuthill-McKee order gives reverse Cuthill-McKee; the inverse is built
        // afterwards so it matches the final order.
        if (isReverse) {
            Array.Reverse(this.Perm);
        }
        InversePermutation();
    }

    /// <summary>
    /// Perm maps new position to old node, and PermInverse maps old node back to its new position.
    /// </summary>
    private void InversePermutation() {
        for(int i = 0, N = Perm.Length; i < N; i++) {
            PermInverse[Perm[i]] = i;
        }
    }

    /// <summary>
    /// Setup maskarray, levels array, and permutation array.
    /// </summary>
    private void SetupPermutationArray(ref Struct ds) {
        // -----Internal Parameters-----
        // Variables           Description
        // =========           ===========

        // MASK          marks the vertices not yet included
        //               in the level structure
        // MASKVAL       the value that MASK(*) must have in
        //     order that a node is considered for inclusion
        //     in the current level structure

        this.Perm = new int[ds.N];
        this.PermInverse = new int[ds.N];

        ds.mask = new int[ds.N]; // These two lines replace the B and BDONE flags.
        ds.levels = new int[ds.N + 1];
        // Only one root is used at the start, namely node 0, since Perm begins as the identity.
        ds.nfirst = 1; // Number of levels generated
        ds.maskval = 1; // If MASK(i)==MASKVAL then i is not yet numbered

        for(int i = 0; i < ds.N; i++) {
            this.Perm[i] = i;
            this.PermInverse[i] = i;
            ds.mask[i] = 1;
            ds.levels[i] = 0;
        }
    }

    // Refine the rooted spanning level structure.
    private void RefineSpanningLevelStructure(ref Struct ds, ref StructUnion dsu) {
        // Each pass turns the nodes between istart and iend into the next level; the loop stops
        // when a pass adds no new node.
        while(ds.istart < ds.iend) {
            ds.nlev = ds.nlev + 1;
            ds.levels[ds.nlev - 1] = ds.istart + 1;
            OrderNodesByLevel(ref ds,ref dsu);
        }
    }

    private void OrderNodesByLevel(ref Struct ds, ref StructUnion dsu) {
        // New neighbours are appended after the current level, so knbr counts the filled part of
        // Perm.
        int knbr = ds.iend;
        {
            for(int knod = ds.istart + 1; knod <= ds.iend; knod++) {
                int nabor = this.Perm[knod - 1];
                // ia[nabor+1] - ia[nabor] is the degree of nabor

                // For each neighbour of an element from perm[ls]
                // that has not been marked, we mark it and store
                // it in perm
                {
                    for(int kstop = ds.ia[nabor]; kstop < ds.ia[nabor + 1]; kstop++) {
                        dsu.j = ds.ja[kstop];
                        // Each node is marked when it is appended, so no node is added twice even
                        // when several nodes in a level share it.
                        if(ds.mask[dsu.j] == ds.maskval) {
                            knbr++;
                            ds.mask[dsu.j] = 0;
                            this.Perm[knbr - 1] = dsu.j;
                        }
                    }
                }
            }
        }
        ds.istart = ds.iend;
        ds.iend = knbr;
    }

    private void RootedLevelStructure(ref Struct ds) {
        // This marks the beginning and end of a level
        // The subsequent levels are stored in (perm,levels).

        // -----internal parameters---------------
        // Variables          Description
        // =========          ===========

        // maskval       if mask[i] == maskval node i is not
        //               included in the level structure
        // nlev          number of levels generated
        // istart        start of a level in perm
        // iend          end of level in perm

        ds.nlev = 0;
        ds.istart = 0;
        ds.iend = ds.nfirst;

        var dsu = new StructUnion {
            j = 0,
        };
        // The root is marked before the search so that it is not enqueued again as its own
        // neighbour.
        while(dsu.j < ds.nfirst) {
            ds.mask[this.Perm[dsu.j]] = 0;
            ++dsu.j;
        }

        // Generate the level structure rooted at node perm[0].
        // The nodes in each level are stored consecutively.

        RefineSpanningLevelStructure(ref ds, ref dsu);

        // Any node still unmarked after a search lies in another connected component; it becomes a
        // new root, so every node is numbered once.
        for(int i = 1; i < ds.N; i++) {
            if(ds.mask[i - 1] == ds.maskval) {
                ds.istart = ds.iend; // If graph is not connected, continue from next root(i)
                ds.iend = ds.iend + 1;
                this.Perm[ds.iend - 1] = i - 1;

                // mark and switch this component off (DONE with this component
                ds.mask[i - 1] = 0;

                RefineSpanningLevelStructure(ref ds, ref dsu);
            }
        }
        // Closes the last level, so levels[k] to levels[k+1]-1 give the 1-based bounds of level k.
        ds.levels[ds.nlev] = ds.iend + 1;

        // Re-modify mask
        {
            // Resets the mask for all numbered nodes, leaving it ready for another ordering pass.
            for(int j = 0; j < ds.iend; j++) {
                ds.mask[this.Perm[j]] = ds.maskval;
            }
        }
    }
    private struct Struct {
        public Reorder vn;
        // the order of the matrix
        public int N;

        // for each vertex, MASK tells whether it is not yet numbered.
        public int[] mask; // node

        // LEVELS[K] and LEVELS[K+1]-1 are the first and last vertex of the kth level
        public int[] levels;

        // NLEV: number of levels
        // ISTART: The starting vertex for a level (index in permutation array)
        public int nfirst, maskval, nlev, istart, iend;
        public int[] ia, ja;
        
    }
    private struct StructUnion {
        public int j;
    }
}
