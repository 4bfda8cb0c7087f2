' Builds compact copies of the editor's live level data. It walks each entity list, skips expired
' entries and copies the rest, in order, into the matching Reduced array. As each list is
' compacted, it records an old-to-new index table for every entry whose position moved. Later
' lists and the final action passes use those tables to rewrite CategoryRef links so they point at
' the new positions. Order therefore matters: objects, crystals, chains, joints, graphics, sounds
' and motors are compacted before anything that refers to them, and action remapping runs last.
' The physics engine is paused for the whole run and resumed only if it was running beforehand.
Option Strict On

Imports System.IO
Imports System.Math
Imports Physics2DDotNet
Imports Physics2DDotNet.ForceGenerators
Imports Physics2DDotNet.Detectors
Imports Physics2DDotNet.Joints
Imports Physics2DDotNet.Solvers

Partial Public Class Level_Editor

    ''' <summary>
    ''' Every category loop below follows one pattern. Counter counts survivors and so becomes each
    ''' survivor's new index. When Counter differs from the source index i, a Mod_Struc pair (iOld,
    ''' iNew) is appended. Counter never exceeds i, so each recorded iNew is smaller than its iOld,
    ''' and pairs are appended in ascending iOld order.
    ''' </summary>
    Public Sub CompileReduced()
        ' Captured before pausing so the engine is restarted at the end only when it was running;
        ' a level compiled while paused stays paused.
        Dim inloop As Boolean = PEngine.Running
        ' Pausing holds the simulation still while body states are read one body at a time through
        ' many separate engine calls.
        PEngine.Pause()

        ' ReDim to -1 yields an empty array, so each call starts the list empty and grows it with
        ' ReDim Preserve as survivors are found.
        ReDim ReducedObjects(-1)
        ' Counter is the index of the last copied entry; -1 means none yet, so the first survivor
        ' lands at index 0.
        Dim Counter As Integer = -1
        ' mStruct is the old-to-new table for physics objects, read later by joints, sounds,
        ' motors, switches, partitions and actions. mCounter is its last valid index, so every
        ' loop To mCounter runs zero times while it is -1.
        Dim mStruct() As Mod_Struc
        Dim mCounter As Integer = -1
        ReDim mStruct(-1)

        ' nObjects is an inclusive upper bound, so the loop visits nObjects + 1 slots, expired
        ' ones included.
        For i As Integer = 0 To nObjects
            If PhysicsObjects(i).IsExpired = False Then
                Counter += 1
                ReDim Preserve ReducedObjects(Counter)
                ' GetState writes into the new entry's P and a fields through its arguments, and
                ' GetAdvCollisionIgnorer fills ColGrps and IgnoredGrps the same way.
                PEngine.GetState(PhysicsObjects(i).PhysicsRef, ReducedObjects(Counter).P, ReducedObjects(Counter).a)
                PEngine.GetAdvCollisionIgnorer(PhysicsObjects(i).PhysicsRef, ReducedObjects(Counter).ColGrps, ReducedObjects(Counter).IgnoredGrps)
                ReducedObjects(Counter).Velocity = PEngine.Velocity(PhysicsObjects(i).PhysicsRef)
                ReducedObjects(Counter).AngularDampening = PEngine.AngularDampening(PhysicsObjects(i).PhysicsRef)
                ReducedObjects(Counter).GridSpacing = PEngine.GetGridSpacing(PhysicsObjects(i).PhysicsRef)
                ReducedObjects(Counter).V = PEngine.GetVertexes(PhysicsObjects(i).PhysicsRef)
                ReducedObjects(Counter).Width = PhysicsObjects(i).Width
                ReducedObjects(Counter).Height = PhysicsObjects(i).Height
                ReducedObjects(Counter).Mass = PEngine.GetMass(PhysicsObjects(i).PhysicsRef)
                ReducedObjects(Counter).Material = PhysicsObjects(i).Material
                ' The texture is kept as the path TMan reports for the live handle, not as the
                ' handle itself.
                ReducedObjects(Counter).Tex = TMan.GetTexturePath(PhysicsObjects(i).Tex)
                ReducedObjects(Counter).Fixed = PhysicsObjects(i).Fixed
                ReducedObjects(Counter).Grabbable = PhysicsObjects(i).Grabbable
                ReducedObjects(Counter).Visible = PhysicsObjects(i).visible

                ' Only moved entries get a pair, since an index that did not shift needs no
                ' rewrite. Example: slots 0 to 3 with slot 1 expired give slot 0 staying 0 (no
                ' pair), slot 2 becoming 1 as (2,1), and slot 3 becoming 2 as (3,2).
                If (Counter <> i) Then
                    mCounter += 1
                    ReDim Preserve mStruct(mCounter)
                    mStruct(mCounter).iOld = i
                    mStruct(mCounter).iNew = Counter
                End If
            End If
        Next


        ' Crystals follow the same pattern; m2Struct serves Crystal-type references held by
        ' joints, sounds, partitions and actions.
        ReDim ReducedCrystals(-1)
        Counter = -1
        Dim m2Counter As Integer = -1
        Dim m2Struct() As Mod_Struc
        ReDim m2Struct(-1)


        ' nCrystals is an inclusive upper bound, as with objects.
        For i As Integer = 0 To nCrystals
            If Crystals(i).IsExpired = False Then
                Counter += 1
                ReDim Preserve ReducedCrystals(Counter)
                PEngine.GetAdvCollisionIgnorer(Crystals(i).PhysicsRef, ReducedCrystals(Counter).ColGrps, ReducedCrystals(Counter).IgnoredGrps)
                ' This GetState overload returns the position directly. Crystals keep only
                ' position, velocity, collision groups, type and remaining lifespan.
                ReducedCrystals(Counter).Pos = PEngine.GetState(Crystals(i).PhysicsRef)
                ReducedCrystals(Counter).Velocity = PEngine.Velocity(Crystals(i).PhysicsRef)
                ReducedCrystals(Counter).Type = Crystals(i).Type
                ReducedCrystals(Counter).Lifespan = Crystals(i).Lifespan


                If (Counter <> i) Then
                    m2Counter += 1
                    ReDim Preserve m2Struct(m2Counter)
                    m2Struct(m2Counter).iOld = i
                    m2Struct(m2Counter).iNew = Counter
                End If
            End If
        Next

        ' Chains are copied as their settings plus per-body states and joint anchors; m3Struct
        ' maps Chain-type references.
        ReDim ReducedChains(-1)
        Counter = -1
        Dim m3Counter As Integer = -1
        Dim m3Struct() As Mod_Struc
        ReDim m3Struct(-1)
        For i As Integer = 0 To nChains
            If Chains(i).IsExpired = False Then
                Counter += 1
                ReDim Preserve ReducedChains(Counter)
                ReducedChains(Counter).Spacing = Chains(i).Spacing
                ReducedChains(Counter).Width = Chains(i).Width
                ReducedChains(Counter).Height = Chains(i).Height
                ReducedChains(Counter).Mass = Chains(i).Mass
                ReducedChains(Counter).Grabbable = Chains(i).Grabbable
                ReducedChains(Counter).Visible = Chains(i).Visible
                ReducedChains(Counter).Tex = TMan.GetTexturePath(Chains(i).Tex)
                ' A JointTex of -1 means the chain has no joint texture; it is saved as an empty
                ' string instead of being passed to TMan.
                If Chains(i).JointTex <> -1 Then
                    ReducedChains(Counter).JointTex = TMan.GetTexturePath(Chains(i).JointTex)
                Else
                    ReducedChains(Counter).JointTex = ""
                End If
                ReducedChains(Counter).Mat = Chains(i).Mat
                ReducedChains(Counter).DistTol = Chains(i).DistTol
                ReducedChains(Counter).Softness = Chains(i).Softness

                ReducedChains(Counter).nBodies = Chains(i).nBodies
                ' nBodies is the last body index, so Bodies is sized 0 To nBodies and the loop
                ' below fills every slot.
                ReDim ReducedChains(Counter).Bodies(ReducedChains(Counter).nBodies)
                For j As Integer = 0 To ReducedChains(Counter).nBodies
                    PEngine.GetState(Chains(i).Bodies(j), ReducedChains(Counter).Bodies(j).P, ReducedChains(Counter).Bodies(j).a)
                    PEngine.GetAdvCollisionIgnorer(Chains(i).Bodies(j), ReducedChains(Counter).Bodies(j).Colgrps, ReducedChains(Counter).Bodies(j).IgnoredGrps)
                    ' Grid spacing and vertices are read from body 0 on every pass, so the chain
                    ' keeps a single shape taken from its first body, while each body still gets
                    ' its own state and collision groups.
                    ReducedChains(Counter).GridSpacing = PEngine.GetGridSpacing(Chains(i).Bodies(0))
                    ReducedChains(Counter).V = PEngine.GetVertexes(Chains(i).Bodies(0))
                Next

                ' nJoints is likewise an inclusive upper bound.
                ReducedChains(Counter).nJoints = Chains(i).nJoints
                ReDim ReducedChains(Counter).Joints(ReducedChains(Counter).nJoints)
                For j As Integer = 0 To ReducedChains(Counter).nJoints
                    ' Endpoints b1 and b2 are copied unchanged with no table lookup; only the
                    ' anchors are read from the live joint object j.
                    ReducedChains(Counter).Joints(j).b1 = Chains(i).Joints(j).b1
                    ReducedChains(Counter).Joints(j).b2 = Chains(i).Joints(j).b2
                    ReducedChains(Counter).Joints(j).a1 = Chains(i).Joints(j).j.Anchor1
                    ReducedChains(Counter).Joints(j).a2 = Chains(i).Joints(j).j.Anchor2
                Next

                If (Counter <> i) Then
                    m3Counter += 1
                    ReDim Preserve m3Struct(m3Counter)
                    m3Struct(m3Counter).iOld = i
                    m3Struct(m3Counter).iNew = Counter
                End If
            End If
        Next

        ' Joints come after objects, crystals and chains so both endpoints can be remapped through
        ' those tables. m4Struct then maps Joint-type references held by switches and actions.
        ReDim ReducedJoints(-1)
        Counter = -1
        Dim m4Counter As Integer = -1
        Dim m4Struct() As Mod_Struc
        ReDim m4Struct(-1)
        For i As Integer = 0 To nJoints
            ' Expiry here is read from the physics joint's Lifetime rather than from a flag on the
            ' entry itself.
            If Joints(i).J.Lifetime.IsExpired = False Then
                Counter += 1
                ReDim Preserve ReducedJoints(Counter)
                ' Type selects which Physics2DDotNet class J is cast to, and DirectCast throws if
                ' J is not that class. FixedHinge keeps Anchor and LocalAnchor, Hinge and
                ' StiffHinge keep both anchors, and the two angle kinds keep an angle and a
                ' softness only. A type matching no branch keeps just B1 and B2.
                If Joints(i).Type = Joint_Enum.FixedHinge Then
                    Dim hinge As FixedHingeJoint = DirectCast(Joints(i).J, FixedHingeJoint)
                    ReducedJoints(Counter).Type = Joint_Enum.FixedHinge
                    ' A fixed hinge has one world anchor and one local anchor, so A1 and A2 carry
                    ' different kinds of point here than for the other hinges.
                    ReducedJoints(Counter).A1 = hinge.Anchor
                    ReducedJoints(Counter).A2 = hinge.LocalAnchor
                    ReducedJoints(Counter).Tex = Joints(i).Tex
                    ReducedJoints(Counter).Disttol = hinge.DistanceTolerance
                    ReducedJoints(Counter).Softness = hinge.Softness

                ElseIf Joints(i).Type = Joint_Enum.Hinge Then
                    Dim hinge As HingeJoint = DirectCast(Joints(i).J, HingeJoint)
                    ReducedJoints(Counter).Type = Joint_Enum.Hinge
                    ReducedJoints(Counter).A1 = hinge.Anchor1
                    ReducedJoints(Counter).A2 = hinge.Anchor2
                    ReducedJoints(Counter).Tex = Joints(i).Tex
                    ReducedJoints(Counter).Disttol = hinge.DistanceTolerance
                    ReducedJoints(Counter).Softness = hinge.Softness

                ElseIf Joints(i).Type = Joint_Enum.StiffHinge Then
                    Dim hinge As StiffHingeJoint = DirectCast(Joints(i).J, StiffHingeJoint)
                    ReducedJoints(Counter).Type = Joint_Enum.StiffHinge
                    ReducedJoints(Counter).A1 = hinge.Anchor1
                    ReducedJoints(Counter).A2 = hinge.Anchor2
                    ReducedJoints(Counter).Tex = Joints(i).Tex
                    ReducedJoints(Counter).Disttol = hinge.DistanceTolerance
                    ' A stiff hinge has two softness values: HingeSoftness goes into Softness,
                    ' matching the other hinge kinds, and AngleSoftness goes into SoftnessA.
                    ReducedJoints(Counter).Softness = hinge.HingeSoftness
                    ReducedJoints(Counter).Angle = hinge.Angle
                    ReducedJoints(Counter).SoftnessA = hinge.AngleSoftness

                ElseIf Joints(i).Type = Joint_Enum.FixedAngle Then
                    Dim angle As FixedAngleJoint = DirectCast(Joints(i).J, FixedAngleJoint)
                    ReducedJoints(Counter).Type = Joint_Enum.FixedAngle
                    ReducedJoints(Counter).Angle = angle.Angle
                    ReducedJoints(Counter).Tex = Joints(i).Tex
                    ReducedJoints(Counter).Softness = angle.Softness

                ElseIf Joints(i).Type = Joint_Enum.Angle Then
                    Dim angle As AngleJoint = DirectCast(Joints(i).J, AngleJoint)
                    ReducedJoints(Counter).Type = Joint_Enum.Angle
                    ReducedJoints(Counter).Angle = angle.Angle
                    ReducedJoints(Counter).Tex = Joints(i).Tex
                    ReducedJoints(Counter).Softness = angle.Softness
                End If

                ' Both endpoints are copied whole first; below, only CategoryRef is overwritten,
                ' and only when the old index appears in that category's table.
                ReducedJoints(Counter).B1 = Joints(i).B1
                ReducedJoints(Counter).B2 = Joints(i).B2

                ' Only PhysicsObject, Chain and Crystal endpoints are looked up. A ref not found
                ' in its table keeps its value, which is correct for any item whose index did not
                ' shift.
                If Joints(i).B1.Type = Object_Category.PhysicsObject Then
                    For j As Integer = 0 To mCounter
                        ' The test reads the source joint's ref, not the copy, so a value already
                        ' written into the copy is never tested again.
                        If mStruct(j).iOld = Joints(i).B1.CategoryRef Then
                            ReducedJoints(Counter).B1.CategoryRef = mStruct(j).iNew
                        End If
                    Next

                ElseIf Joints(i).B1.Type = Object_Category.Chain Then
                    For j As Integer = 0 To m3Counter
                        If m3Struct(j).iOld = Joints(i).B1.CategoryRef Then
                            ReducedJoints(Counter).B1.CategoryRef = m3Struct(j).iNew
                        End If
                    Next
                ElseIf Joints(i).B1.Type = Object_Category.Crystal Then
                    For j As Integer = 0 To m2Counter
                        If m2Struct(j).iOld = Joints(i).B1.CategoryRef Then
                            ReducedJoints(Counter).B1.CategoryRef = m2Struct(j).iNew
                        End If
                    Next
                End If

                ' The second endpoint goes through the same three tables.
                If Joints(i).B2.Type = Object_Category.PhysicsObject Then
                    For j As Integer = 0 To mCounter
                        If mStruct(j).iOld = Joints(i).B2.CategoryRef Then
                            ReducedJoints(Counter).B2.CategoryRef = mStruct(j).iNew
                        End If
                    Next

                ElseIf Joints(i).B2.Type = Object_Category.Chain Then
                    For j As Integer = 0 To m3Counter
                        If m3Struct(j).iOld = Joints(i).B2.CategoryRef Then
                            ReducedJoints(Counter).B2.CategoryRef = m3Struct(j).iNew
                        End If
                    Next
                ElseIf Joints(i).B2.Type = Object_Category.Crystal Then
                    For j As Integer = 0 To m2Counter
                        If m2Struct(j).iOld = Joints(i).B2.CategoryRef Then
                            ReducedJoints(Counter).B2.CategoryRef = m2Struct(j).iNew
                        End If
                    Next
                End If

                If (Counter <> i) Then
                    m4Counter += 1
                    ReDim Preserve m4Struct(m4Counter)
                    m4Struct(m4Counter).iOld = i
                    m4Struct(m4Counter).iNew = Counter
                End If
            End If
        Next

        ' Graphics are compacted before sounds and motors, since both can name a graphic; mGStruct
        ' maps Graphic-type references.
        ReDim ReducedGraphics(-1)
        Counter = -1
        Dim mGCounter As Integer = -1
        Dim mGStruct() As Mod_Struc
        ReDim mGStruct(-1)
        For i As Integer = 0 To nGraphics
            If Graphics(i).IsExpired = False Then
                Counter += 1
                ReDim Preserve ReducedGraphics(Counter)
                ReducedGraphics(Counter).nFrames = Graphics(i).nFrames
                ' Frames is sized by the upper bound nFrames, and each frame handle is stored as
                ' its texture path.
                ReDim ReducedGraphics(Counter).Frames(Graphics(i).nFrames)
                For j As Integer = 0 To Graphics(i).nFrames
                    ReducedGraphics(Counter).Frames(j) = TMan.GetTexturePath(Graphics(i).Frames(j))
                Next
                ReducedGraphics(Counter).Speed = Graphics(i).Speed
                ReducedGraphics(Counter).Scaling = Graphics(i).Scaling
                ReducedGraphics(Counter).Lifetime = Graphics(i).Lifetime
                ReducedGraphics(Counter).Angle = Graphics(i).Angle
                ReducedGraphics(Counter).Visible = Graphics(i).Visible
                ReducedGraphics(Counter).Width = Graphics(i).Width
                ReducedGraphics(Counter).Height = Graphics(i).Height
                ReducedGraphics(Counter).Pos = Graphics(i).Pos
                ReducedGraphics(Counter).Velocity = Graphics(i).Velocity

                If (Counter <> i) Then
                    mGCounter += 1
                    ReDim Preserve mGStruct(mGCounter)
                    mGStruct(mGCounter).iOld = i
                    mGStruct(mGCounter).iNew = Counter
                End If
            End If
        Next

        ' Sounds are compacted before the action passes so nmStruct exists for Sound-type targets
        ' remapped at the end.
        ReDim ReducedSounds(-1)
        Counter = -1
        Dim nmStruct() As Mod_Struc
        Dim nmCounter As Integer = -1
        ReDim nmStruct(-1)
        For i As Integer = 0 To nSounds
            If Sounds(i).IsExpired = False Then
                Counter += 1
                ReDim Preserve ReducedSounds(Counter)
                ' Like textures, a sound is kept as the path SoundMan reports for its live
                ' reference.
                ReducedSounds(Counter).path = SoundMan.Path(Sounds(i).ref)
                ReducedSounds(Counter).bLoop = Sounds(i).bLoop
                ReducedSounds(Counter).b3D = Sounds(i).b3D
                ReducedSounds(Counter).Pos = Sounds(i).pos
                ReducedSounds(Counter).Vol = Sounds(i).Vol
                ReducedSounds(Counter).Pan = Sounds(i).Pan
                ReducedSounds(Counter).Item = Sounds(i).Item
                ' While SoundsPaused is set, the stored WasPlaying flag decides bPlaying.
                ' Otherwise SoundMan is asked whether the sound is playing at this moment.
                If SoundsPaused = True Then
                    If Sounds(i).WasPlaying = True Then
                        ReducedSounds(Counter).bPlaying = True
                    Else
                        ReducedSounds(Counter).bPlaying = False
                    End If
                Else
                    If SoundMan.IsPlaying(Sounds(i).ref) = True Then
                        ReducedSounds(Counter).bPlaying = True
                    Else
                        ReducedSounds(Counter).bPlaying = False
                    End If
                End If

                ' A sound's Item may name a physics object, chain, crystal or graphic, so four
                ' tables are consulted. The type is read from the copy, but the ref compared is
                ' the source sound's, which the copy holds unchanged until a match overwrites it.
                If ReducedSounds(Counter).Item.Type = Object_Category.PhysicsObject Then
                    For j As Integer = 0 To mCounter
                        If mStruct(j).iOld = Sounds(i).Item.CategoryRef Then
                            ReducedSounds(Counter).Item.CategoryRef = mStruct(j).iNew
                        End If
                    Next


                ElseIf ReducedSounds(Counter).Item.Type = Object_Category.Chain Then
                    For j As Integer = 0 To m3Counter
                        If m3Struct(j).iOld = Sounds(i).Item.CategoryRef Then
                            ReducedSounds(Counter).Item.CategoryRef = m3Struct(j).iNew
                        End If
                    Next
                ElseIf ReducedSounds(Counter).Item.Type = Object_Category.Crystal Then
                    For j As Integer = 0 To m2Counter
                        If m2Struct(j).iOld = Sounds(i).Item.CategoryRef Then
                            ReducedSounds(Counter).Item.CategoryRef = m2Struct(j).iNew
                        End If
                    Next
                ElseIf ReducedSounds(Counter).Item.Type = Object_Category.Graphic Then
                    For j As Integer = 0 To mGCounter
                        If mGStruct(j).iOld = Sounds(i).Item.CategoryRef Then
                            ReducedSounds(Counter).Item.CategoryRef = mGStruct(j).iNew
                        End If
                    Next
                End If

                If (Counter <> i) Then
                    nmCounter += 1
                    ReDim Preserve nmStruct(nmCounter)
                    nmStruct(nmCounter).iOld = i
                    nmStruct(nmCounter).iNew = Counter
                End If
            End If
        Next

        ' Motors are compacted before the action passes; m5Struct maps Motor-type action targets.
        ReDim ReducedMotors(-1)
        Counter = -1
        Dim m5Counter As Integer = -1
        Dim m5Struct() As Mod_Struc
        ReDim m5Struct(-1)
        For i As Integer = 0 To nMotors
            If Motors(i).IsExpired = False Then
                Counter += 1
                ReDim Preserve ReducedMotors(Counter)
                ReducedMotors(Counter).Pos = Motors(i).Pos
                ReducedMotors(Counter).Force = Motors(i).Force
                ReducedMotors(Counter).Active = Motors(i).Active
                ReducedMotors(Counter).B1 = Motors(i).B1
                ReducedMotors(Counter).B2 = Motors(i).B2
                ' A copy, so the action remap below leaves the live motor's actions alone.
                If Motors(i).Actions IsNot Nothing Then ReducedMotors(Counter).Actions = CType(Motors(i).Actions.Clone(), Action_Structure())
                ReducedMotors(Counter).Item = Motors(i).Item
                ReducedMotors(Counter).OnReachLimit = Motors(i).OnReachLimit
                ReducedMotors(Counter).MinV = Motors(i).MinV
                ReducedMotors(Counter).MaxV = Motors(i).MaxV
                ' nActions is copied from the source, so the remap pass walks indices 0 To
                ' nActions of the cloned array.
                ReducedMotors(Counter).nActions = Motors(i).nActions
                ReducedMotors(Counter).Reversed = Motors(i).Reversed
                ReducedMotors(Counter).TimeLimit = Motors(i).TimeLimit
                ReducedMotors(Counter).DelayTime = Motors(i).DelayTime

                ' A motor's Item is remapped only for PhysicsObject and Graphic. The two Ifs
                ' cannot both apply, since Type holds a single value.
                If ReducedMotors(Counter).Item.Type = Object_Category.PhysicsObject Then
                    For j As Integer = 0 To mCounter
                        If mStruct(j).iOld = Motors(i).Item.CategoryRef Then
                            ReducedMotors(Counter).Item.CategoryRef = mStruct(j).iNew
                        End If
                    Next
                End If
                If ReducedMotors(Counter).Item.Type = Object_Category.Graphic Then
                    For j As Integer = 0 To mGCounter
                        If mGStruct(j).iOld = Motors(i).Item.CategoryRef Then
                            ReducedMotors(Counter).Item.CategoryRef = mGStruct(j).iNew
                        End If
                    Next
                End If

                If (Counter <> i) Then
                    m5Counter += 1
                    ReDim Preserve m5Struct(m5Counter)
                    m5Struct(m5Counter).iOld = i
                    m5Struct(m5Counter).iNew = Counter
                End If
            End If
        Next

        ' Switches record no index table, as nothing in this method refers to a switch by index.
        ReDim ReducedSwitches(-1)
        Counter = -1
        For i As Integer = 0 To nSwitches
            If Switches(i).IsExpired = False Then
                Counter += 1
                ReDim Preserve ReducedSwitches(Counter)
                ReducedSwitches(Counter).Type = Switches(i).Type
                ReducedSwitches(Counter).Distance = Switches(i).Distance
                ReducedSwitches(Counter).p = Switches(i).p
                ReducedSwitches(Counter).Item = Switches(i).Item
                ReducedSwitches(Counter).Active = Switches(i).Active
                ' nActions starts at -1 with an empty Actions array and grows by one per source
                ' action, so it ends as the copy's last valid index.
                ReducedSwitches(Counter).nActions = -1
                ReDim ReducedSwitches(Counter).Actions(-1)

                ' Switch items are remapped for PhysicsObject and Joint. Here the test reads the
                ' copy's own CategoryRef. A value rewritten mid-scan cannot match a later pair,
                ' because later pairs have a larger iOld than the rewritten iNew.
                If ReducedSwitches(Counter).Item.Type = Object_Category.PhysicsObject Then
                    For j As Integer = 0 To mCounter
                        If mStruct(j).iOld = ReducedSwitches(Counter).Item.CategoryRef Then
                            ReducedSwitches(Counter).Item.CategoryRef = mStruct(j).iNew
                        End If
                    Next
                ElseIf ReducedSwitches(Counter).Item.Type = Object_Category.Joint Then
                    For j As Integer = 0 To m4Counter
                        If m4Struct(j).iOld = ReducedSwitches(Counter).Item.CategoryRef Then
                            ReducedSwitches(Counter).Item.CategoryRef = m4Struct(j).iNew
                        End If
                    Next
                End If

                ' Actions are gathered into a newly allocated array rather than sharing
                ' Switches(i).Actions, and the switch remap at the end writes into that array.
                For Each Itm As Switch_Action_Type In Switches(i).Actions
                    ReducedSwitches(Counter).nActions += 1
                    ReDim Preserve ReducedSwitches(Counter).Actions(ReducedSwitches(Counter).nActions)
                    ReducedSwitches(Counter).Actions(ReducedSwitches(Counter).nActions) = Itm
                Next
            End If
        Next

        ' Timers are compacted with their actions copied into a fresh array, as switches are, for
        ' the shared remap pass at the end.
        ReDim ReducedTimers(-1)
        Counter = -1
        Dim m6Counter As Integer = -1
        Dim m6Struct() As Mod_Struc
        ReDim m6Struct(-1)
        For i As Integer = 0 To nTimers
            If Timers(i).IsExpired = False Then
                Counter += 1
                ReDim Preserve ReducedTimers(Counter)
                ReducedTimers(Counter).Enabled = Timers(i).Enabled
                ReducedTimers(Counter).bLoop = Timers(i).bLoop
                ReducedTimers(Counter).LoopAmount = Timers(i).LoopAmount
                ReducedTimers(Counter).Interval = Timers(i).Interval
                ReducedTimers(Counter).Pos = Timers(i).Pos
                ReducedTimers(Counter).nActions = -1
                ReDim ReducedTimers(Counter).Actions(-1)
                ' Like the switch actions, nActions tracks the last filled index as the array
                ' grows one slot per source action.
                For Each Itm As Action_Structure In Timers(i).Actions
                    ReducedTimers(Counter).nActions += 1
                    ReDim Preserve ReducedTimers(Counter).Actions(ReducedTimers(Counter).nActions)
                    ReducedTimers(Counter).Actions(ReducedTimers(Counter).nActions) = Itm
                Next
                If (Counter <> i) Then
                    m6Counter += 1
                    ReDim Preserve m6Struct(m6Counter)
                    m6Struct(m6Counter).iOld = i
                    m6Struct(m6Counter).iNew = Counter
                End If
            End If
        Next

        ' Water regions keep P1, P2, col and the fluid and wave settings read from Logic. No table
        ' is kept, since nothing here refers to water by index.
        ReDim ReducedWater(-1)
        Counter = -1
        For i As Integer = 0 To nWater
            If Water(i).IsExpired = False Then
                Counter += 1
                ReDim Preserve ReducedWater(Counter)
                ReducedWater(Counter).p1 = Water(i).P1
                ReducedWater(Counter).p2 = Water(i).P2
                ReducedWater(Counter).col = Water(i).col
                ReducedWater(Counter).Density = Water(i).Logic.Density
                ReducedWater(Counter).linearDragCoefficient = Water(i).Logic.LinearDragCoefficient
                ReducedWater(Counter).rotationalDragCoefficient = Water(i).Logic.RotationalDragCoefficient
                ReducedWater(Counter).waveDampeningCoefficient = Water(i).Logic.wave.DampingCoefficient
                ReducedWater(Counter).waveFrequency = Water(i).Logic.wave.Frequency
                ReducedWater(Counter).waveNodeCount = Water(i).Logic.wave.NodeCount
                ReducedWater(Counter).wavegenMin = Water(i).Logic.wave.WaveGeneratorMin
                ReducedWater(Counter).wavegenMax = Water(i).Logic.wave.WaveGeneratorMax
                ReducedWater(Counter).wavegenStep = Water(i).Logic.wave.WaveGeneratorStep
            End If
        Next

        ' Partitions come last among entities because their reset lists refer to objects, chains
        ' and crystals.
        ReDim ReducedPartitions(-1)
        Counter = -1
        For i As Integer = 0 To nPartitions
            If Partitions(i).IsExpired = False Then
                Counter += 1
                ReDim Preserve ReducedPartitions(Counter)
                ReducedPartitions(Counter).Pos = Partitions(i).Pos
                ReducedPartitions(Counter).Width = Partitions(i).Width
                ReducedPartitions(Counter).Height = Partitions(i).Height
                ReducedPartitions(Counter).SpawnPoint = Partitions(i).SpawnPoint
                ReducedPartitions(Counter).nBodiesToReset = -1
                ReDim ReducedPartitions(Counter).BodiesToReset(-1)
                ' Entries of Type none are dropped while copying, so the copy's nBodiesToReset can
                ' be smaller than the source's, and the loop below walks only the kept entries.
                For j As Integer = 0 To Partitions(i).nBodiesToReset
                    If Partitions(i).BodiesToReset(j).Type <> Object_Category.none Then
                        ReducedPartitions(Counter).nBodiesToReset += 1
                        ReDim Preserve ReducedPartitions(Counter).BodiesToReset(ReducedPartitions(Counter).nBodiesToReset)
                        ReducedPartitions(Counter).BodiesToReset(ReducedPartitions(Counter).nBodiesToReset) = Partitions(i).BodiesToReset(j)
                    End If
                Next
                ' Example: if objects 0 to 3 had slot 1 expired, a reset entry naming
                ' PhysicsObject 3 ends as 2 through the pair (3,2).
                For j As Integer = 0 To ReducedPartitions(Counter).nBodiesToReset
                    If ReducedPartitions(Counter).BodiesToReset(j).Type = Object_Category.PhysicsObject Then
                        For k As Integer = 0 To mCounter
                            If mStruct(k).iOld = ReducedPartitions(Counter).BodiesToReset(j).CategoryRef Then
                                ReducedPartitions(Counter).BodiesToReset(j).CategoryRef = mStruct(k).iNew
                            End If
                        Next


                    ElseIf ReducedPartitions(Counter).BodiesToReset(j).Type = Object_Category.Chain Then
                        For k As Integer = 0 To m3Counter
                            If m3Struct(k).iOld = ReducedPartitions(Counter).BodiesToReset(j).CategoryRef Then
                                ReducedPartitions(Counter).BodiesToReset(j).CategoryRef = m3Struct(k).iNew
                            End If
                        Next
                    ElseIf ReducedPartitions(Counter).BodiesToReset(j).Type = Object_Category.Crystal Then
                        For k As Integer = 0 To m2Counter
                            If m2Struct(k).iOld = ReducedPartitions(Counter).BodiesToReset(j).CategoryRef Then
                                ReducedPartitions(Counter).BodiesToReset(j).CategoryRef = m2Struct(k).iNew
                            End If
                        Next
                    End If
                Next
            End If
        Next

        ' Action remapping waits until here because actions can target motors and sounds, whose
        ' tables are filled only above. ReducedTimers.Length - 1 gives -1 for an empty array, so
        ' an empty timer list is skipped.
        ' Timer and motor actions are remapped by one pass, as both hold Action_Structure arrays.
        Dim RemapActions = Sub(Actions() As Action_Structure, nActions As Integer)
            ' The lambda writes into the array it is handed, and arrays are reference types, so
            ' the rewritten refs land directly in ReducedTimers and ReducedMotors. Seven target
            ' categories are handled: PhysicsObject, Joint, Graphic, Motor, Crystal, Chain and
            ' Sound. Any other type is left as it is.
            For j As Integer = 0 To nActions
                If Actions(j).Item.Type = Object_Category.PhysicsObject Then
                    For k As Integer = 0 To mCounter
                        If mStruct(k).iOld = Actions(j).Item.CategoryRef Then
                            Actions(j).Item.CategoryRef = mStruct(k).iNew
                        End If
                    Next
                ElseIf Actions(j).Item.Type = Object_Category.Joint Then
                    For k As Integer = 0 To m4Counter
                        If m4Struct(k).iOld = Actions(j).Item.CategoryRef Then
                            Actions(j).Item.CategoryRef = m4Struct(k).iNew
                        End If
                    Next
                ElseIf Actions(j).Item.Type = Object_Category.Graphic Then
                    For k As Integer = 0 To mGCounter
                        If mGStruct(k).iOld = Actions(j).Item.CategoryRef Then
                            Actions(j).Item.CategoryRef = mGStruct(k).iNew
                        End If
                    Next
                ElseIf Actions(j).Item.Type = Object_Category.Motor Then
                    For k As Integer = 0 To m5Counter
                        If m5Struct(k).iOld = Actions(j).Item.CategoryRef Then
                            Actions(j).Item.CategoryRef = m5Struct(k).iNew
                        End If
                    Next
                ElseIf Actions(j).Item.Type = Object_Category.Crystal Then
                    For k As Integer = 0 To m2Counter
                        If m2Struct(k).iOld = Actions(j).Item.CategoryRef Then
                            Actions(j).Item.CategoryRef = m2Struct(k).iNew
                        End If
                    Next
                ElseIf Actions(j).Item.Type = Object_Category.Chain Then
                    For k As Integer = 0 To m3Counter
                        If m3Struct(k).iOld = Actions(j).Item.CategoryRef Then
                            Actions(j).Item.CategoryRef = m3Struct(k).iNew
                        End If
                    Next
                ElseIf Actions(j).Item.Type = Object_Category.Sound Then
                    For k As Integer = 0 To nmCounter
                        If nmStruct(k).iOld = Actions(j).Item.CategoryRef Then
                            Actions(j).Item.CategoryRef = nmStruct(k).iNew
                        End If
                    Next
                End If
            Next
        End Sub
        For i As Integer = 0 To ReducedTimers.Length - 1
            RemapActions(ReducedTimers(i).Actions, ReducedTimers(i).nActions)
        Next
        For i As Integer = 0 To ReducedMotors.Length - 1
            RemapActions(ReducedMotors(i).Actions, ReducedMotors(i).nActions)
        Next

        ' Switch actions are remapped inline instead of through RemapActions because each
        ' Switch_Action_Type holds its Action_Structure in an Action field. The categories and
        ' tables match the lambda's.
        For i As Integer = 0 To ReducedSwitches.Length - 1
            For j As Integer = 0 To ReducedSwitches(i).nActions
                If ReducedSwitches(i).Actions(j).Action.Item.Type = Object_Category.PhysicsObject Then
                    For k As Integer = 0 To mCounter
                        If mStruct(k).iOld = ReducedSwitches(i).Actions(j).Action.Item.CategoryRef Then
                            ReducedSwitches(i).Actions(j).Action.Item.CategoryRef = mStruct(k).iNew
                        End If
                    Next
                ElseIf ReducedSwitches(i).Actions(j).Action.Item.Type = Object_Category.Joint Then
                    For k As Integer = 0 To m4Counter
                        If m4Struct(k).iOld = ReducedSwitches(i).Actions(j).Action.Item.CategoryRef Then
                            ReducedSwitches(i).Actions(j).Action.Item.CategoryRef = m4Struct(k).iNew
                        End If
                    Next
                ElseIf ReducedSwitches(i).Actions(j).Action.Item.Type = Object_Category.Graphic Then
                    For k As Integer = 0 To mGCounter
                        If mGStruct(k).iOld = ReducedSwitches(i).Actions(j).Action.Item.CategoryRef Then
                            ReducedSwitches(i).Actions(j).Action.Item.CategoryRef = mGStruct(k).iNew
                        End If
                    Next
                ElseIf ReducedSwitches(i).Actions(j).Action.Item.Type = Object_Category.Motor Then
                    For k As Integer = 0 To m5Counter
                        If m5Struct(k).iOld = ReducedSwitches(i).Actions(j).Action.Item.CategoryRef Then
                            ReducedSwitches(i).Actions(j).Action.Item.CategoryRef = m5Struct(k).iNew
                        End If
                    Next
                ElseIf ReducedSwitches(i).Actions(j).Action.Item.Type = Object_Category.Crystal Then
                    For k As Integer = 0 To m2Counter
                        If m2Struct(k).iOld = ReducedSwitches(i).Actions(j).Action.Item.CategoryRef Then
                            ReducedSwitches(i).Actions(j).Action.Item.CategoryRef = m2Struct(k).iNew
                        End If
                    Next
                ElseIf ReducedSwitches(i).Actions(j).Action.Item.Type = Object_Category.Chain Then
                    For k As Integer = 0 To m3Counter
                        If m3Struct(k).iOld = ReducedSwitches(i).Actions(j).Action.Item.CategoryRef Then
                            ReducedSwitches(i).Actions(j).Action.Item.CategoryRef = m3Struct(k).iNew
                        End If
                    Next
                ElseIf ReducedSwitches(i).Actions(j).Action.Item.Type = Object_Category.Sound Then
                    For k As Integer = 0 To nmCounter
                        If nmStruct(k).iOld = ReducedSwitches(i).Actions(j).Action.Item.CategoryRef Then
                            ReducedSwitches(i).Actions(j).Action.Item.CategoryRef = nmStruct(k).iNew
                        End If
                    Next
                End If
            Next
        Next
        ' Restores the engine state captured in inloop at the start of the method.
        If inloop = True Then
            PEngine.Unpause()
        End If
    End Sub

End Class
