/*
 * Builds a textured box mesh from the scene's extent and draws it as a sky. The constructor makes
 * a twelve-face mesh in two subsets and loads the matching side and top textures from
 * SkyboxTexturesRepository. UpdatePosition stores the point the box follows, and Draw renders it
 * with depth writes, lighting and fog off, then resets the render state. Dispose frees the mesh
 * and both textures.
 */
using System;
using Microsoft.DirectX;
using Microsoft.DirectX.Direct3D;

namespace LordaTia
{
    public class Skybox : IDisposable
    {
        private CustomVertex.PositionTextured[] vertices;
        private int[] indices;
        private Mesh skyMesh;
        private Device dxDevice;
        private Texture[] textures = new Texture[2];
        Extent extent;
        Vector3 position;

        public Skybox(Extent extent, Device dxDevice, int skyboxIndex)
        {
            this.dxDevice = dxDevice;
            this.extent = extent;
            position = Vector3.Empty;
            // The box height is the larger of 60% of the wider horizontal span and fifteen times
            // the vertical span; for DeltaX 1000, DeltaY 800 and DeltaZ 50 that is max(600, 750) =
            // 750.
            float skyMaxZ = Math.Max(extent.DeltaX, extent.DeltaY) * 0.6f;
            skyMaxZ = Math.Max(skyMaxZ, extent.DeltaZ * 15); // extend high skies

            // Vertices 0-4 ring the base and 5-9 the rim, walking the four corners back to the
            // start, so u runs 0, 0.25, 0.5, 0.75, 1 and the side texture wraps once around the
            // walls; 4 and 9 repeat 0 and 5 in position only so the last wall can end at u = 1.
            // Vertices 10-13 form the lid one unit below the rim, with their own coordinates.
            vertices = new CustomVertex.PositionTextured[14];
            vertices[0] = new CustomVertex.PositionTextured(0, 0, 0, 0, 0.55f);
            vertices[1] = new CustomVertex.PositionTextured(extent.DeltaX*2, 0, 0, 0.25f, 0.55f);
            vertices[2] = new CustomVertex.PositionTextured(extent.DeltaX*2, extent.DeltaY*2, 0, 0.5f, 0.55f);
            vertices[3] = new CustomVertex.PositionTextured(0, extent.DeltaY*2, 0, 0.75f, 0.55f);
            vertices[4] = new CustomVertex.PositionTextured(0, 0, 0, 1, 0.55f);

            vertices[5] = new CustomVertex.PositionTextured(0, 0, skyMaxZ, 0, 0.01f);
            vertices[6] = new CustomVertex.PositionTextured(extent.DeltaX*2, 0, skyMaxZ, 0.25f, 0.01f);
            vertices[7] = new CustomVertex.PositionTextured(extent.DeltaX*2, extent.DeltaY*2, skyMaxZ, 0.5f, 0.01f);
            vertices[8] = new CustomVertex.PositionTextured(0, extent.DeltaY*2, skyMaxZ, 0.75f, 0.01f);
            vertices[9] = new CustomVertex.PositionTextured(0, 0, skyMaxZ, 1, 0.01f);
            vertices[10] = new CustomVertex.PositionTextured(0, 0, skyMaxZ - 1, 0, 0.01f);
            vertices[11] = new CustomVertex.PositionTextured(extent.DeltaX * 2, 0, skyMaxZ - 1, 0, 1);
            vertices[12] = new CustomVertex.PositionTextured(extent.DeltaX * 2, extent.DeltaY * 2, skyMaxZ - 1, 1, 1);
            vertices[13] = new CustomVertex.PositionTextured(0, extent.DeltaY*2, skyMaxZ - 1, 1, 0.01f);

            // Six quads of two triangles each, in order base, four walls, lid, giving the 12 faces
            // and 14 vertices the Mesh is created with.
            indices = new int[] { 
                0, 1, 2, 0, 2, 3,
                0, 1, 6, 0, 6, 5,
                1, 2, 7, 1, 7, 6,
                2, 3, 8, 2, 8, 7,
                3, 4, 9, 3, 9, 8,
                10,11,12,10,12,13
            };

            // Use32Bit matches the int[] index data, and Managed lets Direct3D restore the buffers
            // after a lost device.
            skyMesh = new Mesh(12, 14, MeshFlags.Managed | MeshFlags.Use32Bit, CustomVertex.PositionTextured.Format, dxDevice);
            skyMesh.SetVertexBufferData(vertices, LockFlags.None);
            skyMesh.SetIndexBufferData(indices, LockFlags.None);
            int[] attributes = skyMesh.LockAttributeBufferArray(LockFlags.Discard);
            for (int i = 0; i < attributes.Length; i++)
            {
                // Faces 0-9 (base and walls) get attribute 0, drawn with the side texture; faces
                // 10-11 (the lid) get 1, drawn with the top texture.
                if (i < 10) attributes[i] = 0;
                else attributes[i] = 1;
            }
            skyMesh.UnlockAttributeBuffer(attributes);

            // Adjacency needs three entries per face and is required by OptimizeInPlace, which
            // reorders faces for the vertex cache.
            int[] adj = new int[skyMesh.NumberFaces * 3];
            skyMesh.GenerateAdjacency(0.5f, adj);
            skyMesh.OptimizeInPlace(MeshFlags.OptimizeVertexCache, adj);


            // Element 0 of the repository pair is the sides bitmap and element 1 the top, matching
            // attribute ids 0 and 1.
            textures[0] = Texture.FromBitmap(dxDevice, SkyboxTexturesRepository.GetTexturesAt(skyboxIndex)[0], Usage.None, Pool.Managed);
            textures[1] = Texture.FromBitmap(dxDevice, SkyboxTexturesRepository.GetTexturesAt(skyboxIndex)[1], Usage.None, Pool.Managed);
        }

        /// <summary>
        /// Stores the point shifted back by half the extent in X and Y; Draw subtracts the same
        /// half again, so with DeltaX 1000 an X of 500 is stored as 0 and drawn at -500.
        /// </summary>
        public void UpdatePosition(Vector3 position)
        {
            this.position = position;
            this.position.X -= extent.DeltaX / 2;
            this.position.Y -= extent.DeltaY / 2;
        }

        public void Draw()
        {
            // Depth writes stay off so the sky never hides geometry drawn after it; lighting and
            // fog are off so the textures show unchanged, and clamping keeps the u = 0 and u = 1
            // edges from sampling across the seam.
            dxDevice.RenderState.ZBufferWriteEnable = false;
            dxDevice.RenderState.Lighting = false;
            dxDevice.RenderState.FogEnable = false;
            dxDevice.SetSamplerState(0, SamplerStageStates.AddressU, (int)TextureAddress.Clamp);
            dxDevice.SetSamplerState(0, SamplerStageStates.AddressV, (int)TextureAddress.Clamp);
            Matrix oldWorld = dxDevice.Transform.World;

            try
            {
                float scale = 0.01f;
                // In Direct3D's row-vector order the translation is applied before the 0.01
                // scaling, so the offsets are scaled too: an X range of -500 to 1500 becomes -5 to
                // 15.
                dxDevice.Transform.World = Matrix.Translation(position.X - extent.DeltaX/2, position.Y - extent.DeltaY/2, extent.MinZ) * Matrix.Scaling(scale, scale, scale);

                // The loop index serves as both subset id and texture index, relying on the
                // attribute table holding ids 0 and 1.
                for (int i = 0; i < skyMesh.GetAttributeTable().Length; i++)
                {
                    dxDevice.SetTexture(0, textures[i]);
                    skyMesh.DrawSubset(i);
                    dxDevice.SetTexture(0, null);
                }
                
            }
            finally
            {
                // Apart from the saved world matrix, state is reset to fixed values (lighting and
                // depth writes on, fog from Settings.Fog, wrap addressing) rather than to what was
                // set before Draw.
                dxDevice.SetTexture(0, null);
                dxDevice.Transform.World = oldWorld;
                dxDevice.RenderState.Lighting = true;
                dxDevice.RenderState.ZBufferWriteEnable = true;
                dxDevice.RenderState.FogEnable = Settings.Fog;
                dxDevice.SetSamplerState(0, SamplerStageStates.AddressU, (int)TextureAddress.Wrap);
                dxDevice.SetSamplerState(0, SamplerStageStates.AddressV, (int)TextureAddress.Wrap);
            }
        }

        /// <summary>
        /// The bitmaps belong to the static repository and stay there; only the Direct3D objects
        /// built from them are freed.
        /// </summary>
        public void Dispose()
        {
            if (skyMesh != null)
                skyMesh.Dispose();
            if (textures[0] != null)
                textures[0].Dispose();
            if (textures[1] != null)
                textures[1].Dispose();
        }
    }
}
